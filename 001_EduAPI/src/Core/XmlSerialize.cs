/*
 * Saves, loads and copies objects as XML using XmlSerializer, as a base for document classes.
 * DeSerialize from a path records that path in XmlPath, so a later Save writes back to the same
 * file. Copy and DeSerialize from a stream both go through GetStream's in-memory XML and rewind it
 * before reading. SetParentValue is run on each fresh copy.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using System.Reflection;
using EduAPI.Net;

namespace EduAPI.Core
{
    using File = System.IO.File;
    /// <summary>
    /// XML文档基类
    /// </summary>
    public class XmlSerialize : AiFmXmlBase
    {
        /// <summary>
        /// Set only by DeSerialize from a file path. XmlSerializer writes public members only, so
        /// this protected field is never saved and a deserialized copy starts with it unset.
        /// </summary>
        protected string XmlPath;

        /// <summary>
        /// 必继承
        /// 实例继承给父值
        /// </summary>
        public void SetParentValue(object value, object valueObj)
        {
            try
            {
                // Looks up a property on the runtime type whose name comes from the string lookup;
                // attr is null if the type has no such property.
                dynamic attr = value.GetType().GetProperty(StringResources.StringLookup.GetString(4228));
                if (valueObj != null && attr != null)
                {
                    // Only runs when both a value and the property exist, so passing null for
                    // valueObj leaves the property unchanged.
                    attr.SetValue(value, valueObj);
                }
                attr = value.GetType().GetProperty(StringResources.StringLookup.GetString(4228));
                if (attr == null)
                {
                    return;
                }

                PropertyInfo[] propers = value.GetType().GetProperties();
                foreach (PropertyInfo proper in propers)
                {
                    if (proper.Name == StringResources.StringLookup.GetString(4228))
                    {
                        continue;
                    }
                    object keyValue = proper.GetValue(value);
                    if (keyValue == null)
                    {
                        continue;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any reflection error is shown to the user rather than rethrown, so callers carry
                // on normally.
                MessageBoxEx.Show(ex.StackTrace + ex.Message);
            }
        }

        /// <summary>
        /// 复制出一个新的实例
        /// </summary>
        /// <returns>实例</returns>
        public XmlSerialize Copy(Type type)
        {
            Stream stm = GetStream();
            // GetStream leaves the position at the end of the written XML; without rewinding,
            // deserialization would find no content.
            stm.Position = 0;
            StreamReader sr = new StreamReader(stm);
            XmlSerializer xmlSerializer = new XmlSerializer(type);
            XmlSerialize copy = (XmlSerialize)xmlSerializer.Deserialize(sr);
            // Passing null means the lookup-named property is not overwritten.
            copy.SetParentValue(copy, null);
            return copy;
        }

        /// <summary>
        /// 序列化对象
        /// </summary>
        public void Save()
        {
            using (XmlWriter xmlWriter = XmlWriter.Create(XmlPath))
            {
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                // An empty prefix and namespace stop the serializer from adding its default xsi
                // and xsd declarations to the root element.
                ns.Add("", "");
                XmlSerializer serializer = new XmlSerializer(this.GetType());
                serializer.Serialize(xmlWriter, this, ns);
            }
        }

        /// <summary>
        /// 序列化对象并保存
        /// </summary>
        public void SaveAs(string XmlPath)
        {
            // The parameter hides the field, so XmlPath is not changed and a later Save still
            // targets the original file.
            using (XmlWriter xmlWriter = XmlWriter.Create(XmlPath))
            {
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                ns.Add("", "");
                XmlSerializer serializer = new XmlSerializer(this.GetType());
                serializer.Serialize(xmlWriter, this, ns);
            }
        }

        /// <summary>
        /// 序列化对象并转换成MemoryStream
        /// </summary>
        /// <returns>stream</returns>
        public MemoryStream GetStream()
        {
            MemoryStream mStream = new MemoryStream();
            // Disposing the writer flushes the XML into mStream; by default it does not close the
            // stream, so it can still be returned.
            using (XmlWriter xmlWriter = XmlWriter.Create(mStream))
            {
                XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
                ns.Add("", "");
                XmlSerializer serializer = new XmlSerializer(this.GetType());
                serializer.Serialize(xmlWriter, this, ns);
            }
            return mStream;
        }

        /// <summary>
        /// 反序列化为具体类型
        /// </summary>
        /// <typeparam name="T">类型</typeparam>
        /// <param name="xmlStream">XML文件流</param>
        /// <returns>实例</returns>
        public static T DeSerialize<T>(Stream xmlStream)
        {
            // The stream must be seekable, because reading starts from position 0.
            xmlStream.Position = 0;
            StreamReader sr = new StreamReader(xmlStream);
            XmlSerializer xmlSerializer = new XmlSerializer(typeof(T));
            return (T)xmlSerializer.Deserialize(sr);
        }

        /// <summary>
        /// 反序列化为具体类型
        /// </summary>
        /// <typeparam name="T">类型</typeparam>
        /// <param name="xmlDocPath">XML文件路径</param>
        /// <returns>实例</returns>
        public static T DeSerialize<T>(string xmlDocPath)
        {
            if (!File.Exists(xmlDocPath))
            {
                // A missing file gives null for reference types instead of throwing.
                return default(T);
            }
            using (StreamReader sr = new StreamReader(xmlDocPath))
            {
                XmlSerializer xmlSerializer = new XmlSerializer(typeof(T));
                object obj = xmlSerializer.Deserialize(sr);
                // T must derive from XmlSerialize, or this cast throws InvalidCastException.
                XmlSerialize xmlSerialize = (XmlSerialize)obj;
                xmlSerialize.XmlPath = xmlDocPath;
                return (T)obj;
            }
        }
    }
}
