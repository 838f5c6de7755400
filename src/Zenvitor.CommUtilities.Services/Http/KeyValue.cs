namespace Zenvitor.CommUtilities.Services.Http
{
    /// <summary>
    /// One multipart form field; with a FilePath it is that file's upload part.
    /// </summary>
    public class KeyValue
    {
        public string Key { get; set; }

        public string Value { get; set; }

        public string FilePath { get; set; }

        public KeyValue(string key, string value)
        {
            Key = key;
            Value = value;
        }

        public KeyValue(string key, string value, string filePath) : this(key, value)
        {
            FilePath = filePath;
        }
    }
}
