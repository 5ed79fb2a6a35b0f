using System;
using System.Drawing;
using System.Xml;

namespace EduAPI.File
{
    /// <summary>
    /// Reads the product's encrypted resources (.rgb). No decoder ships, so nothing is read.
    /// </summary>
    public static class IOTranform
    {
        public static XmlDocument ToXmlByEncrypt(string path, out Exception error)
        {
            error = new NotSupportedException("No decoder for the encrypted file " + path);
            return null;
        }

        public static Image ToBitmapImageByEncrypt(string path)
        {
            return null;
        }
    }
}
