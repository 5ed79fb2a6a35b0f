/*
 * Defines the contract between the host and plug-in scoring code. An ActivityContext bundle is
 * passed to every hook. Abstract Rule and Verify checks each return a pass/fail bool from Excute.
 * A MajorApplication base has startup and close hooks that do nothing by default, while OpenToptip
 * must be supplied by each subclass. StuApplication drives these through its Startup, OpenToptip
 * and VerifyToptip calls.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;
using EduAPI.DB;

namespace EduAPI.External
{
    /// <summary>
    /// Document and uiapp are untyped and can be set by the host at any time, while the application
    /// is fixed when the context is built.
    /// </summary>
    public class ActivityContext
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private object _document;

        public object Document
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get => _document;
            [MethodImpl(MethodImplOptions.NoInlining)] set => _document = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private object _uiApp;

        public object uiapp
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get => _uiApp;
            [MethodImpl(MethodImplOptions.NoInlining)] set => _uiApp = value;
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private EduApplication _eduApp;

        public EduApplication eduApp
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get => _eduApp;
            [MethodImpl(MethodImplOptions.NoInlining)] private set => _eduApp = value;
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public ActivityContext(EduApplication eduApp)
        {
            this.eduApp = eduApp;
        }
    }

    /// <summary>
    /// 评分规则
    /// </summary>
    public abstract class Rule
    {
        public abstract bool Excute(ActivityContext context);
    }

    /// <summary>
    /// 校验
    /// </summary>
    public abstract class Verify
    {
        /// <summary>
        /// StuApplication.VerifyToptip creates instances through Activator.CreateInstance, so a
        /// subclass needs a public parameterless constructor.
        /// </summary>
        public abstract bool Excute(ActivityContext context);
    }

    /// <summary>
    /// 应用程序
    /// </summary>
    public abstract class MajorApplication
    {
        /// <summary>
        /// 当插件启动时
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void OnStartup(ActivityContext context)
        {
        }

        /// <summary>
        /// 当插件关闭时
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public virtual void OnClosed(ActivityContext context)
        {
        }

        /// <summary>
        /// 启动主题
        /// </summary>
        public abstract void OpenToptip(ActivityContext context);
    }
}
