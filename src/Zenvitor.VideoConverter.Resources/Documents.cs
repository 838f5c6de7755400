using System.IO;

namespace Zenvitor.VideoConverter.Resources
{
    /// <summary>
    /// Data documents shipped in this assembly.
    /// </summary>
    public static class Documents
    {
        /// <summary>
        /// The built-in profiles as XML for <see cref="XmlProfiles"/>.
        /// </summary>
        public static string profile
        {
            get
            {
                using (var stream = typeof(Documents).Assembly.GetManifestResourceStream("Zenvitor.VideoConverter.Resources.profile.xml"))
                using (var reader = new StreamReader(stream))
                    return reader.ReadToEnd();
            }
        }
    }
}
