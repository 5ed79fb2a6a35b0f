namespace StringResources
{
    /// <summary>
    /// The product's hidden string table. It is not decoded: every lookup gives an empty string.
    /// </summary>
    public static class StringLookup
    {
        public static string GetString(int id)
        {
            return "";
        }
    }
}
