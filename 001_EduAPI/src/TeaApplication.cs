/*
 * Creates teacher applications over an existing project archive and builds new archives from
 * template files under EduModule.SystemPath. CreateForRevit stamps the current workplace version
 * and registers the instance globally, while CreateTemp only flags the path as temporary.
 * NewProject writes a header and a project database into a fresh archive, and lets the caller
 * adjust the database first.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using EduAPI.Core;
using EduAPI.DB;
using EduAPI.Library;
using EduAPI.Net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace EduAPI
{
    /// <summary>
    /// 教师 API 类
    /// </summary>
    public partial class TeaApplication : EduApplication
    {
        [MethodImpl(MethodImplOptions.NoInlining)]
        private TeaApplication(PathInfo pPathInfo) : base(pPathInfo)
        {
        }

        /// <summary>
        /// 创建一个 PU 版本
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TeaApplication CreateForRevit(string projectZipPath)
        {
            //1 检测文件是否存在
            if (!System.IO.File.Exists(projectZipPath))
                throw new CxException(projectZipPath + " 文件不存在.");
            // Reached only when the archive exists. The project version is overwritten in memory
            // with the current workplace version.
            var pathInfo = new PathInfo(projectZipPath);
            var app = new TeaApplication(pathInfo);
            app.HeaderInfo.VersionInfo.ProjectVersion = AppHepler.GetWorkPlaceVersion();
            EduModule.InitPuEduApp(app);
            return app;
        }

        /// <summary>
        /// 创建临时版本
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static TeaApplication CreateTemp(string projectZipPath)
        {
            //1 检测文件是否存在
            if (!System.IO.File.Exists(projectZipPath))
                throw new CxException(projectZipPath + " 文件不存在.");
            var pathInfo = new PathInfo(projectZipPath);
            // Unlike CreateForRevit, the temporary instance is not registered in EduModule and
            // keeps its stored project version.
            pathInfo.IsTemp = true;
            return new TeaApplication(pathInfo);
        }

        /// <summary>
        /// NewProject calls this to edit the template project database before defaults are filled
        /// in and the database is written.
        /// </summary>
        public delegate void OptionSettingNewProject(EduXmlProjectDatabase xmlDb);

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool NewProject(string projectZipPath, int rvtVersion,
            OptionSettingNewProject option = null)
        {
            //1 创建文件夹
            var dir = Path.GetDirectoryName(Path.GetFullPath(projectZipPath));
            if (!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            var systemPath = EduModule.SystemPath;
            var pathInfo = new PathInfo(projectZipPath);
            var zip = ZipLoader.CreateOpen(projectZipPath);
            var dbFileName = systemPath + @"\@Header\ProjectDbDefualt.etmf";
            var headerFn = systemPath + @"\@Header\Header.emthd";
            // The header template gets the Revit version passed in. Its creation and project
            // versions are both set to the current workplace version, and its creation time comes
            // from the local clock.
            var xmlHeader = XmlSerialize.DeSerialize<EduXmlHeaderInfo>(headerFn);
            xmlHeader.RevitVersion = rvtVersion;
            xmlHeader.VersionInfo.CreateVersion = AppHepler.GetWorkPlaceVersion();
            xmlHeader.VersionInfo.ProjectVersion = AppHepler.GetWorkPlaceVersion();
            xmlHeader.VersionInfo.CreateTime = TimerClock.ToDateTimeString(DateTime.Now);
            zip.AddStream(@"Header.emthd", xmlHeader.GetStream());
            var xmlDB = XmlSerialize.DeSerialize<EduXmlProjectDatabase>(dbFileName);
            // The callback runs first, so any names it sets are kept. Only empty project and exam
            // names fall back to the archive's file name.
            option?.Invoke(xmlDB);
            if (string.IsNullOrEmpty(xmlDB.ProjectName))
                xmlDB.ProjectName = pathInfo.FileName;
            if (string.IsNullOrEmpty(xmlDB.ExamInfo.Name))
                xmlDB.ExamInfo.Name = pathInfo.FileName;
            zip.AddStream("ProjectDB.etmf", xmlDB.GetStream());
            zip.Save();
            // Returns true whenever it gets this far; any failure surfaces as an exception.
            zip.Dispose();
            return true;
        }
    }
}
