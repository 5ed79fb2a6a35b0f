namespace EduAPI.DB
{
    /// <summary>
    /// Where a package comes from and how it was opened.
    /// </summary>
    public class PathInfo
    {
        public PathInfo(string fullName)
        {
            FullName = fullName;
        }

        /// <summary>Path of the package file.</summary>
        public string FullName { get; }

        /// <summary>Package file name without its extension.</summary>
        public string FileName => System.IO.Path.GetFileNameWithoutExtension(FullName);

        public bool IsTemp { get; set; }

        /// <summary>True for a package that TeaApplication opened.</summary>
        public bool IsTeacher { get; internal set; }
    }
}
