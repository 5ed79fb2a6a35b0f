using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace EduAPI.Net
{
    /// <summary>
    /// A text file of name=value lines; a name may repeat. Every set is written back to the file.
    /// </summary>
    public class TextLoader
    {
        private readonly string path;
        private readonly List<KeyValuePair<string, string>> lines = new List<KeyValuePair<string, string>>();

        private TextLoader(string path)
        {
            this.path = path;
        }

        public static TextLoader CreateByPath(string path)
        {
            var loader = new TextLoader(path);
            if (System.IO.File.Exists(path))
            {
                foreach (var line in System.IO.File.ReadAllLines(path))
                {
                    int i = line.IndexOf('=');
                    if (i > 0)
                        loader.lines.Add(new KeyValuePair<string, string>(line.Substring(0, i).Trim(), line.Substring(i + 1).Trim()));
                }
            }
            return loader;
        }

        /// <summary>
        /// The first value of the name, or null.
        /// </summary>
        public string GetParam(string name)
        {
            return GetParams(name).FirstOrDefault();
        }

        public List<string> GetParams(string name)
        {
            return lines.Where(l => l.Key == name).Select(l => l.Value).ToList();
        }

        public void SetParam(string name, string value)
        {
            SetParams(name, new List<string> { value });
        }

        /// <summary>
        /// Replaces every value of the name with the given ones, where the name first stood.
        /// </summary>
        public void SetParams(string name, List<string> values)
        {
            int at = lines.FindIndex(l => l.Key == name);
            lines.RemoveAll(l => l.Key == name);
            lines.InsertRange(at < 0 ? lines.Count : at, values.Select(v => new KeyValuePair<string, string>(name, v)));
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            System.IO.File.WriteAllLines(path, lines.Select(l => l.Key + "=" + l.Value));
        }
    }

    /// <summary>
    /// Marks in file names.
    /// </summary>
    public static class IDC
    {
        /// <summary>The name part shared by the toolbox's own plug-in files in Revit's add-in folders.</summary>
        public const string IDC_AutoZV_plugin_HEADER = "AutoZV";
    }

    /// <summary>
    /// The version text of each supported Revit year.
    /// </summary>
    public static class RvtStartupPath
    {
        public const string Revit2016 = "2016";
        public const string Revit2017 = "2017";
        public const string Revit2018 = "2018";
        public const string Revit2019 = "2019";
        public const string Revit2020 = "2020";
        public const string Revit2021 = "2021";
        public const string Revit2022 = "2022";
        public const string Revit2023 = "2023";
        public const string Revit2024 = "2024";
        public const string Revit2025 = "2025";
    }
}
