/*
 * Student-side application that opens a project archive, loads the major and verify configuration,
 * and dispatches to plug-in code. CreateForRevit fully wires an instance: it sets the version and
 * Config, registers the instance in EduModule and builds the countdown clock. CreateForTemp only
 * opens the path. Startup, OpenToptip and VerifyToptip all read Config, so they expect an instance
 * built by CreateForRevit.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using EduAPI.DB;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using EduAPI.Net;
using EduAPI.External;
using System.Diagnostics;
using EduAPI.Core;
using EduAPI.Library;

namespace EduAPI
{
    /// <summary>
    /// 学生 API 类
    /// </summary>
    public class StuApplication : EduApplication
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private EduConfig _config;

        public EduConfig Config
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get => _config;
            [MethodImpl(MethodImplOptions.NoInlining)] private set => _config = value;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        private StuApplication(PathInfo pathInfo) : base(pathInfo)
        {
        }

        /// <summary>
        ///  RevitPU 版本
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static StuApplication CreateForRevit(string projectZipPath)
        {
            var pathInfo = new PathInfo(projectZipPath);
            var app = new StuApplication(pathInfo);
            app.HeaderInfo.VersionInfo.ProjectVersion = AppHepler.GetWorkPlaceVersion();
            app.Config = EduConfig.Create();
            EduModule.InitPuEduApp(app);
            // The clock keeps this instance and reads its ProjectDb exam info when started.
            app.TimerClock = new TimerClock(app);
            return app;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static StuApplication CreateForTemp(string projectZipPath)
        {
            var pathInfo = new PathInfo(projectZipPath);
            // No version, Config, registration or clock is set here, so Config and TimerClock stay
            // null.
            return new StuApplication(pathInfo);
        }

        /// <summary>
        /// 插件启动时
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool Startup(ActivityContext context)
        {
            // Each configured major application gets its startup hook in configuration order. The
            // method returns true unless a hook throws.
            foreach (var app in Config.MajorConfig.MajorApps)
            {
                app.OnStartup(context);
            }

            return true;
        }

        /// <summary>
        /// 启动主题
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool OpenToptip(ActivityContext context)
        {
            var topDb = this.ActivityDbToptip;
            // With no active topic nothing opens and the result is still true.
            if (topDb != null)
            {
                var majorApp
                    = Config.MajorConfig.GetMajorApplication(topDb.MajorName);
                majorApp.OpenToptip(context);
            }

            return true;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public bool VerifyToptip(ActivityContext context)
        {
            // The topic comes from the context's application rather than this instance, while the
            // verify type is looked up in this instance's Config.
            var topDb = context.eduApp.ActivityDbToptip;
            if (topDb == null)
                throw new Exception("请添加一个主题.");
            var rules = topDb.GetRuleNames();
            if (rules.Count == 0)
                throw new Exception("没法添加评分规则.");
            var verifyType = Config.VerifyConfig.GetRuleType(topDb.VerifyName);
            if (verifyType == null)
                throw new Exception("选择的主题无法创建，程序创建评分程序失败，请检测是否有DLL定义." +
                                    "\r\n ");
            // A resolved type that is not a Verify yields false rather than an exception.
            var verify = Activator.CreateInstance(verifyType) as Verify;
            if (verify == null)
                return false;
            return verify.Excute(context);
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public Stream GetExtraFile(string pathName)
        {
            // Reads from the same Infos\Extra\ folder in the archive that
            // TeaApplication.AddExtraFile writes to.
            return this.Zip.GetSteam(@"Infos\Extra\" + pathName);
        }

        public TimerClock TimerClock;
    }
}
