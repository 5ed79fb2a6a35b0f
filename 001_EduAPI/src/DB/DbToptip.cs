using System.Collections.Generic;
using System.IO;
using System.Linq;
using EduAPI.Core;
using EduAPI.Net;

namespace EduAPI.DB
{
    /// <summary>
    /// A topic database: a zip holding its XML database and its files (<c>All</c> is the teacher
    /// model). A caller builds one with <c>new DbToptip()</c>, fills <see cref="XmlDb"/> and puts
    /// files into <see cref="Zip"/>.
    /// </summary>
    public class DbToptip
    {
        private const string DbName = "Toptip.etmf";

        public DbToptip()
        {
            Zip = ZipLoader.CreateNew();
            XmlDb = new ToptipXmlDb();
        }

        public DbToptip(Stream stream)
        {
            Zip = ZipLoader.CreateOpen(stream);
            XmlDb = XmlSerialize.DeSerialize<ToptipXmlDb>(Zip.GetSteam(DbName));
        }

        public ZipLoader Zip { get; }
        public ToptipXmlDb XmlDb { get; }

        public string TopicName { get => XmlDb.TopicName; set => XmlDb.TopicName = value; }
        public string MajorName { get => XmlDb.MajorName; set => XmlDb.MajorName = value; }
        public string VerifyName { get => XmlDb.VerifyName; set => XmlDb.VerifyName = value; }
        public string RunRvtPath { get => XmlDb.RunRvtPath; set => XmlDb.RunRvtPath = value; }

        /// <summary>
        /// The grading rules of the topic: the algorithm of each question, once each.
        /// </summary>
        public List<string> GetRuleNames()
        {
            return XmlDb.TopicInfos.TopicDetails.SelectMany(g => g.TopicDetails)
                .Select(q => q.CorrespondingAlgorithm.ToString()).Distinct().ToList();
        }

        public bool ExportFile(string name, string path)
        {
            return Zip.ExportFile(name, path);
        }

        /// <summary>
        /// The topic as a zip, its database written in.
        /// </summary>
        public Stream GetStream()
        {
            Zip.AddStream(DbName, XmlDb.GetStream());
            return Zip.GetZipSteam();
        }
    }
}
