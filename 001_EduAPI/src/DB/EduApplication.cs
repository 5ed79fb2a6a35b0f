using EduAPI.Core;
using EduAPI.Net;

namespace EduAPI.DB
{
    /// <summary>
    /// An open exam package: header, project database and topics, held in a ZipLoader.
    /// </summary>
    public class EduApplication
    {
        private const string HeaderName = "Header.emthd";
        private const string ProjectDbName = "ProjectDB.etmf";

        public EduApplication(PathInfo pathInfo)
        {
            SrcPathInfo = pathInfo;
            pathInfo.IsTeacher = this is TeaApplication;
            Zip = ZipLoader.CreateOpen(pathInfo.FullName);
            HeaderInfo = XmlSerialize.DeSerialize<EduXmlHeaderInfo>(Zip.GetSteam(HeaderName));
            ProjectDb = XmlSerialize.DeSerialize<EduXmlProjectDatabase>(Zip.GetSteam(ProjectDbName));
        }

        public PathInfo SrcPathInfo { get; }
        public ZipLoader Zip { get; private set; }
        public EduXmlHeaderInfo HeaderInfo { get; }
        public EduXmlProjectDatabase ProjectDb { get; }
        public DbToptip ActivityDbToptip { get; private set; }

        public void SetActivityDbToptip(int id)
        {
            ActivityDbToptip = GetDbTopic(id);
        }

        /// <summary>
        /// The topic stored as <c>id.toptip</c>, or null when the package has none.
        /// </summary>
        public DbToptip GetDbTopic(int id)
        {
            var stream = Zip.GetSteam(id + ".toptip");
            return stream == null ? null : new DbToptip(stream);
        }

        /// <summary>
        /// Writes the header and the project database back and saves the package to its file.
        /// </summary>
        public void SaveProject()
        {
            Zip.AddStream(HeaderName, HeaderInfo.GetStream());
            Zip.AddStream(ProjectDbName, ProjectDb.GetStream());
            Zip.Save();
            // The archive reaches its file only when disposed, so it is reopened for further work.
            Zip.Dispose();
            Zip = ZipLoader.CreateOpen(SrcPathInfo.FullName);
        }

        public void Dispose()
        {
            Zip.Dispose();
        }
    }
}
