/*
 * Provides one shared text value naming the build.
 */
namespace BRData
{
    public class BuildInfo
    {
        /// <summary>
        /// Not const or readonly, so any code can reassign it.
        /// </summary>
        public static string Name = "This is BuildRebar";
    }
}
