/*
 * Clears two bits in the private m_Flags field of System.Uri through reflection, so the path and
 * query are no longer marked as not canonical. Any failure is swallowed, and the same instance is
 * returned either way.
 */
using System;
using System.Reflection;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension {
    public static class UriExt {
        private static readonly FieldInfo FlagsFieldInfo = typeof(Uri).GetField("m_Flags", BindingFlags.Instance | BindingFlags.NonPublic);

        public static Uri ForceCanonical(this Uri uri) {
            if (uri != null) {
                try {
                    // The value is unused; the read only makes the PathAndQuery getter run before
                    // the flags are read and rewritten.
                    var temp = uri.PathAndQuery;

                    var flags = (ulong)FlagsFieldInfo.GetValue(uri);

                    // remove Flags.PathNotCanonical and Flags.QueryNotCanonical
                    flags &= ~(ulong)(0x30);

                    FlagsFieldInfo.SetValue(uri, flags);
                } catch {
                    
                }
            }

            return uri;
        }
    }
}
