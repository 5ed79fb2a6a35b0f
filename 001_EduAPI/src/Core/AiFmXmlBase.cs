namespace EduAPI.Core
{
    /// <summary>
    /// Root of the package's XML documents; XmlSerialize holds their reading and writing.
    /// </summary>
    public abstract class AiFmXmlBase
    {
    }
}
