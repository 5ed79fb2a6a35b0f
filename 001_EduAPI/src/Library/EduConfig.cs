using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using EduAPI.Core;
using EduAPI.External;

namespace EduAPI.Library
{
    /// <summary>
    /// The configuration in the system folder (EduConfig.xml): the subject apps and the Verify
    /// types, each a name and a type in an assembly beside EduAPI.dll.
    /// </summary>
    public class EduConfig : XmlSerialize
    {
        public MajorConfig MajorConfig { get; set; } = new MajorConfig();
        public VerifyConfig VerifyConfig { get; set; } = new VerifyConfig();

        public static EduConfig Create()
        {
            return DeSerialize<EduConfig>(EduModule.SystemPath + "EduConfig.xml");
        }
    }

    public class ConfigItem
    {
        [XmlAttribute] public string Name { get; set; }
        [XmlAttribute] public string Type { get; set; }
        [XmlAttribute] public string Assembly { get; set; }

        /// <summary>
        /// The type, loaded from its assembly in the folder of EduAPI.dll; null when either is missing.
        /// </summary>
        public Type ResolveType()
        {
            var path = Path.Combine(Path.GetDirectoryName(typeof(ConfigItem).Assembly.Location), Assembly + ".dll");
            return System.IO.File.Exists(path) ? System.Reflection.Assembly.LoadFrom(path).GetType(Type) : null;
        }
    }

    public class MajorConfig
    {
        private Dictionary<string, MajorApplication> apps;

        [XmlElement("App")] public List<ConfigItem> Items { get; set; } = new List<ConfigItem>();

        /// <summary>
        /// One instance of each configured subject app whose type is found, in configuration order.
        /// </summary>
        [XmlIgnore]
        public IEnumerable<MajorApplication> MajorApps => Apps.Values;

        public MajorApplication GetMajorApplication(string name)
        {
            return Apps.TryGetValue(name, out var app) ? app : null;
        }

        private Dictionary<string, MajorApplication> Apps
        {
            get
            {
                if (apps == null)
                {
                    apps = new Dictionary<string, MajorApplication>();
                    foreach (var item in Items)
                    {
                        var type = item.ResolveType();
                        if (type != null)
                            apps[item.Name] = (MajorApplication)Activator.CreateInstance(type);
                    }
                }
                return apps;
            }
        }
    }

    public class VerifyConfig
    {
        [XmlElement("Verify")] public List<ConfigItem> Items { get; set; } = new List<ConfigItem>();

        /// <summary>
        /// The Verify type named <paramref name="name"/>; null for an unknown name or a missing type.
        /// </summary>
        public Type GetRuleType(string name)
        {
            return Items.FirstOrDefault(i => i.Name == name)?.ResolveType();
        }
    }
}
