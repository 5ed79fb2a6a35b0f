using System.IO;

namespace EduRevitAPI
{
    public partial class ScoreCalculate
    {
        /// <summary>
        /// Deletes the temp model of a topic when it is there; a file still held open stays, and the
        /// next topic exports over it.
        /// </summary>
        public static void SafeDeleteFile(string path)
        {
            try
            {
                if (File.Exists(path)) File.Delete(path);
            }
            catch (IOException)
            {
            }
            catch (System.UnauthorizedAccessException)
            {
            }
        }
    }
}
