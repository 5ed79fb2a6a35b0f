using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using EduAPI.DB;

namespace EduAPI
{
    /// <summary>
    /// Holds process-wide state shared by the teacher and student sides: the data folder and the
    /// single active application.
    /// </summary>
    public static class EduModule
    {
        private static string _SysPath;

        public static string SystemPath
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Resolved lazily once from the executing assembly's folder and cached; the result
                // is the EduAPI subfolder next to the DLL, ending with a separator.
                if (_SysPath == null)
                    _SysPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) + @"\EduAPI\";
                return _SysPath;
            }
        }

        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private static EduApplication _eduApp;


        public static EduApplication EduApp
        {
            [MethodImpl(MethodImplOptions.NoInlining)] get => _eduApp;
            [MethodImpl(MethodImplOptions.NoInlining)] private set => _eduApp = value;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static void InitPuEduApp(EduApplication eduApp)
        {
            // Last writer wins; there is only one active application per process.
            EduModule.EduApp = eduApp;
        }
    }
}
