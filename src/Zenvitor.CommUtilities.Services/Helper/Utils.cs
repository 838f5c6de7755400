/*
 * Gathers stateless static helpers for hashing and DES-encrypting strings, pulling text out with
 * regular expressions, walking Json.NET objects, converting between NameValueCollection,
 * dictionaries, JSON and query strings, reading files and gzip streams, and reporting timestamps,
 * culture and region. The DES string methods share one key rule: GetDesKey turns any password into
 * eight ASCII letters that serve as both key and IV. Text from DESEncode or EncryptString
 * therefore decodes only through DESDecode or DecryptString with a password yielding the same
 * letters, and the Base64 pair works the same way. Many helpers catch exceptions and return a
 * fallback (the input unchanged, an empty string, null or a default) instead of throwing. Others,
 * such as RegexGetAll, IsNumeric, MergerArray and GetRegionCode, let exceptions reach the caller.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using System.Security.Cryptography;
using System.IO.Compression;
using System.Runtime.InteropServices;
using System.Windows;
using System.Collections.Specialized;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json;
using System.Globalization;
using System.Threading;
using Microsoft.Win32;
using System.Linq;

namespace Zenvitor.CommUtilities.Services.Helper
{
    public static class Utils
    {
        /// <summary>
        /// 对字符串进行md5哈希编码
        /// </summary>
        /// <param name="strSource"></param>
        /// <returns></returns>
        public static string MD5(string strSource, short Code = 32)
        {
            // The result is the lowercase hex of the MD5 digest of the UTF-8 bytes. BitConverter
            // writes the 16 digest bytes as dash-separated pairs, 47 characters in all, and
            // removing the 15 dashes leaves 32 characters.
            using (System.Security.Cryptography.MD5 md5 = System.Security.Cryptography.MD5.Create())
            {
                byte[] bytes = Encoding.UTF8.GetBytes(strSource);
                return BitConverter.ToString(md5.ComputeHash(bytes)).Replace("-", "").ToLower();
            }
        }

        /// <summary>
        /// 对字符串进行哈希编码
        /// </summary>
        /// <param name="Password"></param>
        /// <param name="ClearString"></param>
        /// <returns></returns>
        public static string SHA1(string Password, string ClearString)
        {
            // This is HMAC-SHA1 keyed with the UTF-8 bytes of Password, not a plain SHA-1 of the
            // text. The 20-byte MAC is returned as Base64, which is 28 characters ending in one
            // '=' pad.
            HMACSHA1 Encoder = new HMACSHA1();
            Encoder.Key = Encoding.UTF8.GetBytes(Password);

            byte[] ClearBytes = Encoding.UTF8.GetBytes(ClearString);

            byte[] HashedBytes = Encoder.ComputeHash(ClearBytes);
            StringBuilder ret = new StringBuilder();
            foreach (byte b in HashedBytes)
                ret.Append(b.ToString() + " ");

            return Convert.ToBase64String(HashedBytes);
        }

        /// <summary>
        /// Fallback password used by GetDesKey when the supplied password contains no ASCII letter,
        /// which includes the empty default of every DES method.
        /// </summary>
        private const string CONST_ENCRYPT_PASSWORD = "PLACEHOLDERKEY";
        /// <summary>
        /// Derives the 8-character DES key by repeating the password's ASCII letters in order. For
        /// example, "ab1c" keeps a, b and c and gives "abcabcab", while "abcdefghij" gives
        /// "abcdefgh". An 8-letter key maps to itself, so applying this twice, as EncryptString and
        /// DecryptString do, yields the same key.
        /// </summary>
        private static string GetDesKey(string Password)
        {
            // Only letters are kept, so digits and symbols in the password do not affect the key.
            // A null password makes Regex throw, which the calling DES method catches.
            var validchar = RegexGetAll(Password, "[a-zA-Z]");
            if (validchar.Length == 0)
            {
                Password = CONST_ENCRYPT_PASSWORD;
                validchar = RegexGetAll(Password, "[a-zA-Z]");
            }

            string key = string.Empty;
            // The inner break only leaves the foreach; the while condition then ends the loop. A
            // password with fewer than eight letters therefore wraps around as many times as
            // needed.
            do
            {
                foreach (var ch in validchar)
                {
                    key += ch;
                    if (key.Length == 8) {
                        break;
                    }
                }

            } while (key.Length < 8);

            return key;
        }

        /// <summary>
        /// Des Encoding for string with UTF8,you needn't to change string to base64
        /// </summary>
        /// <param name="ClearString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESEncodeEncodeWithBase64(string ClearString, string Password = "")
        {
            try
            {
                Password = GetDesKey(Password);

                StringBuilder HexString = new StringBuilder();

                using (DESCryptoServiceProvider DES = new DESCryptoServiceProvider())
                {
                    // Eight ASCII letters encode to exactly 8 bytes, the 64-bit size DES needs for
                    // both key and IV. Because the same bytes serve as IV, the output is
                    // deterministic for a given text and password.
                    byte[] key = System.Text.Encoding.ASCII.GetBytes(Password);
                    byte[] iv = System.Text.Encoding.ASCII.GetBytes(Password);
                    byte[] clearBytes = Encoding.UTF8.GetBytes(ClearString);
                    // CBC is also the provider's default mode, which the decode methods rely on
                    // without setting it. Padding stays at the default PKCS7, so 5 UTF-8 bytes
                    // become one 8-byte block (12 Base64 characters), and exactly 8 bytes become
                    // 16.
                    DES.Mode = CipherMode.CBC;
                    DES.Key = key;
                    DES.IV = iv;
                    string encryptString = "";
                    using (var ms = new MemoryStream())
                    {
                        using (var cs = new CryptoStream(ms, DES.CreateEncryptor(), CryptoStreamMode.Write))
                        {
                            cs.Write(clearBytes, 0, clearBytes.Length);
                            // FlushFinalBlock writes the padded last block into ms, so
                            // ms.ToArray() is read only after it to capture the whole ciphertext.
                            cs.FlushFinalBlock();
                            encryptString = Convert.ToBase64String(ms.ToArray());
                        }
                    }

                    return encryptString;
                }
            }
            catch (Exception)
            {
            }

            // A failure, such as a null ClearString, returns the input text unchanged rather than
            // throwing.
            return ClearString;
        }

        /// <summary>
        /// DES Decoding for string,String has been changed String to Hex By Using Des
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESDecodeWithBase64(string EncryptString, string Password = "")
        {
            try
            {
                Password = GetDesKey(Password);
                // Input that is not valid Base64 throws FormatException here, and the catch
                // returns the input unchanged.
                byte[] decryptBytes = Convert.FromBase64String(EncryptString);

                
                using (DESCryptoServiceProvider DES = new DESCryptoServiceProvider())
                {
                    // Key and IV are rebuilt from the same derived letters used by
                    // DESEncodeEncodeWithBase64, and mode and padding are left at their defaults
                    // (CBC, PKCS7) to match it.
                    DES.Key = System.Text.Encoding.ASCII.GetBytes(Password);
                    DES.IV = System.Text.Encoding.ASCII.GetBytes(Password);

                    MemoryStream memStream = new MemoryStream();
                    using (CryptoStream crypStream = new CryptoStream(memStream, DES.CreateDecryptor(), CryptoStreamMode.Write))
                    {
                        crypStream.Write(decryptBytes, 0, decryptBytes.Length);
                        // A wrong password or altered ciphertext normally fails here on invalid
                        // padding, which also ends in returning the input unchanged.
                        crypStream.FlushFinalBlock();
                        crypStream.Close();
                    }

                    // memStream still yields its bytes after the CryptoStream closes it, because
                    // ToArray works on a closed MemoryStream.
                    string SResult = Encoding.UTF8.GetString(memStream.ToArray()); ;
                    memStream.Close();
                    return SResult;
                }
            }
            catch (Exception)
            {
            }

            return EncryptString;
        }

        /// <summary>
        /// Des Encoding for string
        /// </summary>
        /// <param name="ClearString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESEncode(string ClearString, string Password = "")
        {
            try
            {
                Password = GetDesKey(Password);

                // Default CBC mode and PKCS7 padding make this produce the same cipher bytes as
                // DESEncodeEncodeWithBase64 for the same text and password; only the text form
                // differs.
                DESCryptoServiceProvider DES = new DESCryptoServiceProvider();
                byte[] clearBytes = Encoding.UTF8.GetBytes(ClearString);
                DES.Key = System.Text.Encoding.ASCII.GetBytes(Password);
                DES.IV = System.Text.Encoding.ASCII.GetBytes(Password);
                MemoryStream memStream = new MemoryStream();
                CryptoStream crypStream = new CryptoStream(memStream, DES.CreateEncryptor(), CryptoStreamMode.Write);
                crypStream.Write(clearBytes, 0, clearBytes.Length);
                crypStream.FlushFinalBlock();
                StringBuilder builder = new StringBuilder();
                // Each byte becomes two uppercase hex digits (0x0A gives "0A"), so an 8-byte
                // cipher block gives 16 characters. The output is always twice the padded cipher
                // length.
                foreach (byte num in memStream.ToArray())
                    builder.AppendFormat("{0:X2}", num);
                builder.ToString();
                return builder.ToString();
            }
            catch (Exception)
            {
            }

            // On any failure the clear text is returned unchanged.
            return ClearString;
        }

        /// <summary>
        /// DES Decoding for string,String has been changed String to Hex By Using Des
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESDecode(string EncryptString, string Password ="")
        {
            try
            {
                // Surrounding whitespace is dropped before parsing. Whitespace-only or empty input
                // returns an empty string without touching DES, and a null input throws into the
                // catch, returning null.
                EncryptString = EncryptString.Trim();
                if (string.IsNullOrEmpty(EncryptString))
                {
                    return string.Empty;
                }

                Password = GetDesKey(Password);
                DESCryptoServiceProvider DES = new DESCryptoServiceProvider();
                // The byte count is Length/2 truncated, so an odd trailing hex digit is ignored.
                // For example, "0A1B2" decodes only "0A" and "1B".
                byte[] DDD = new byte[(int)(EncryptString.Length / 2d)];
                for (int x = 0; x <= (int)(EncryptString.Length / 2d - 1d); x++)
                {
                    // Base-16 parsing accepts upper or lower case. A non-hex pair throws
                    // FormatException, and the catch returns the trimmed input.
                    int i = Convert.ToInt32(EncryptString.Substring(x * 2, 2), 16);
                    DDD[x] = Convert.ToByte(i);
                }

                DES.Key = System.Text.Encoding.ASCII.GetBytes(Password);
                DES.IV = System.Text.Encoding.ASCII.GetBytes(Password);
                MemoryStream memStream = new System.IO.MemoryStream();
                CryptoStream crypStream = new CryptoStream(memStream, DES.CreateDecryptor(), CryptoStreamMode.Write);
                crypStream.Write(DDD, 0, DDD.Length);
                // The padding check here is where a mismatched password usually fails.
                crypStream.FlushFinalBlock();

                StringBuilder result = new StringBuilder();

                return Encoding.UTF8.GetString(memStream.ToArray()); ;
            }
            catch (Exception)
            {
            }

            // Because EncryptString was reassigned by Trim, the fallback is the trimmed text, not
            // the original.
            return EncryptString;
        }

        /// <summary>
        /// Encrypt a string
        /// </summary>
        /// <param name="ClearString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string EncryptString(string ClearString, string Password = "")
        {
            try
            {
                // Null and empty strings are returned as they are, so they never reach DESEncode.
                if (string.IsNullOrEmpty(ClearString))
                {
                    return ClearString;
                }

                Password = GetDesKey(Password);

                // DESEncode derives the key again; this gives the same eight letters, since a
                // derived key maps to itself.
                return DESEncode(ClearString, Password);
            }
            catch (Exception)
            {
            }

            return ClearString;
        }

        /// <summary>
        /// Decrypt a string that encrypted
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DecryptString(string EncryptString, string Password = "")
        {
            try
            {
                // Null or empty input skips decryption and falls through to return itself.
                if (!string.IsNullOrEmpty(EncryptString))
                {
                    Password = GetDesKey(Password);
                    return DESDecode(EncryptString, Password);
                }
            }
            catch (Exception)
            {
            }

            return EncryptString;
        }

        /// <summary>
        /// Decrypts Base64 DES text with a fixed key and IV held in this method rather than one
        /// from GetDesKey, so it does not accept output of the other encode methods.
        /// </summary>
        internal static string DecryptByDESForPhoneManager(string EncryptString)
        {
            try
            {
                // Null or empty input is returned as it is. Every other failure path returns an
                // empty string, not the input.
                if (string.IsNullOrEmpty(EncryptString))
                {
                    return EncryptString;
                }

                //a key has 8 chars, 8*8=64 bit
                byte[] PhoneManagerKey = { 1, 2, 3, 4, 5, 6, 7, 8 };
                byte[] PhoneManagerIV = { 8, 7, 6, 5, 4, 3, 2, 1 };

                byte[] Bytes_toDecrypt;
                try
                {
                    // Invalid Base64 returns an empty string at once.
                    Bytes_toDecrypt = Convert.FromBase64String(EncryptString);
                }
                catch
                {
                    return string.Empty;
                }
                MemoryStream msDecrypt = new MemoryStream(Bytes_toDecrypt);
                DESCryptoServiceProvider descsp = new DESCryptoServiceProvider();
                // In Read mode the CryptoStream pulls ciphertext from msDecrypt and hands out
                // plaintext as it is read, with the provider's default CBC mode and PKCS7 padding.
                CryptoStream csDecrypt = new CryptoStream(msDecrypt, descsp.CreateDecryptor(PhoneManagerKey, PhoneManagerIV), CryptoStreamMode.Read);
                StreamReader srDecrypt = new StreamReader(csDecrypt);
                // StreamReader decodes the plaintext as UTF-8 by default, using a byte-order mark
                // if one is present.
                string sResult = srDecrypt.ReadToEnd();
                return sResult;
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Judge value contains in a(mismatch type)
        /// </summary>
        /// <param name="obj"></param>
        /// <param name="array"></param>
        /// <returns></returns>
        public static bool InArray(object obj, Array array)
        {
            // A null array or null obj gives false without scanning.
            if (array != null && obj != null)
            {
                foreach (var item in array)
                {
                    // For boxed values == compares references, so Equals does the real comparison.
                    // A boxed int 5 matches int 5, but not long 5, because Equals also checks the
                    // type.
                    if (item == obj || item.Equals(obj))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Marge two string array
        /// </summary>
        /// <param name="First"></param>
        /// <param name="Second"></param>
        /// <returns></returns>
        public static string[] MergerArray(string[] First, string[] Second)
        {
            // The size works out to First.Length + Second.Length; with lengths 3 and 2 it is 3 + 1
            // + 1 = 5, and Second is copied starting at index 3. There is no try, so a null array
            // throws to the caller.
            string[] result = new string[First.Length + (Second.Length - 1) + 1];
            First.CopyTo(result, 0);
            Second.CopyTo(result, First.Length);
            return result;
        }

        /// <summary>
        /// 当字符串为正则表达式中的匹配串，返回
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <param name="IgnoreCase"></param>
        /// <returns></returns>
        public static string RegexGet(string content, string regexp, bool IgnoreCase = true)
        {
            try
            {
                // The loop returns on the first match, so later matches are never examined. The
                // value is trimmed, and a null content or invalid pattern ends in an empty string.
                foreach (Match match in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    return match.Value.Trim();
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// 获取匹配表达式子结果,确保子结果一定存在
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <param name="groupIndex"></param>
        /// <param name="IgnoreCase"></param>
        /// <returns></returns>
        public static string RegexGetGroup(string content, string regexp, int groupIndex, bool IgnoreCase = true)
        {
            try
            {
                // Only the first match is used whenever groupIndex is non-negative. A negative
                // index walks every match without returning and ends in an empty string.
                foreach (Match match in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    if (groupIndex >= 0)
                    {
                        var groups = match.Groups;
                        if (groups != null && groups.Count >= groupIndex)
                        {
                            // Group 0 is the whole match, and group values are not trimmed, unlike
                            // RegexGet. With content "v=12", pattern @"v=(\d+)" and index 1, the
                            // result is "12".
                            return groups[groupIndex].Value;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        public static System.Text.RegularExpressions.GroupCollection RegexGetGroups(string content, string regexp, bool IgnoreCase = true)
        {
            try
            {
                foreach (Match match in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    // Returns the groups of the first match only. No match, or a failure, gives
                    // null, so callers must check before indexing.
                    return match.Groups;
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        public static string GegexRemove(string content, string regexp)
        {
            try
            {
                // No RegexOptions are passed, so matching here is case-sensitive, unlike the other
                // regex helpers whose default ignores case. A null input or bad pattern gives an
                // empty string.
                return Regex.Replace(content, regexp, "");
            }
            catch (Exception)
            {
                return "";
            }
        }

        public static string RegexGet(string content, string[] regexps, bool IgnoreCase = true)
        {
            try
            {
                // The patterns are applied as a chain, each one searching only the previous match.
                // For example, content "id=42;" with patterns @"id=\d+" then @"\d+" gives "id=42"
                // and then "42". An empty pattern array returns content unchanged.
                foreach (var regexp in regexps)
                {
                    bool results = false;
                    foreach (Match match in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                    {
                        content = match.Value.Trim();
                        results = true;
                        break;
                    }

                    // If any pattern in the chain fails to match, the whole lookup returns an
                    // empty string.
                    if (!results)
                    {
                        return "";
                    }
                }

                return content;
            }
            catch (Exception)
            {
            }

            return "";
        }

        public static string[] RegexGetAll(string content, string regexp, bool IgnoreCase = true)
        {
            List<string> list = new List<string>();

            // There is no try here, so a null content or invalid pattern throws to the caller,
            // including GetDesKey. Each match is trimmed, so a whitespace-only match becomes an
            // empty entry.
            foreach (Match match in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
            {
                list.Add(match.Value.Trim());
            }

            return list.ToArray();
        }

        /// <summary>
        /// Check input string is number
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IsNumeric(string value)
        {
            // Every part is optional, so "", "+", "." and "-." all match. "1.5" and "-3" match,
            // while "1e3" and "1,000" do not. A null value makes Regex.IsMatch throw.
            return System.Text.RegularExpressions.Regex.IsMatch(value, @"^[+-]?\d*[.]?\d*$");
        }

        /// <summary>
        /// Check if input value is unsigned number
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static bool IsUNumeric(string value)
        {
            // This accepts only ASCII digits, and the empty string matches too.
            return System.Text.RegularExpressions.Regex.IsMatch(value, @"^[0-9]*$");
        }

        public static System.Uri ParseUrl(string url)
        {
            try
            {
                if (!string.IsNullOrEmpty(url))
                {
                    // Relative or malformed strings throw UriFormatException, which is caught, so
                    // the result is null; null or empty input also gives null.
                    return new System.Uri(url);
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        public static string GetUrlFullAbsolutePath(Uri uri)
        {
            try
            {
                string Port = string.Empty;
                if (uri.Port != 80 && uri.Port != 443)
                {
                    Port = ":" + uri.Port.ToString();
                }

                // Only scheme, host, optional port and path are kept; query, fragment and user
                // info are left out.
                return string.Format("{0}://{1}{2}{3}", uri.Scheme, uri.Host, Port, uri.AbsolutePath);
            }
            catch (Exception)
            {
            }

            return uri.ToString();
        }

        /// <summary>
        /// Parse Json From A NameValueCollection
        /// </summary>
        /// <param name="nvc"></param>
        /// <returns></returns>
        public static string ParaseJsonFromNameValueCollection(NameValueCollection nvc)
        {
            return SerializeNameValueCollectionToJsonString(nvc);
        }

        /// <summary>
        /// A dictionary Object Parse To Json string
        /// </summary>
        /// <param name="dict"></param>
        /// <returns></returns>
        public static string ParaseJsonFromDictionary(System.Collections.Generic.Dictionary<object, object> dict)
        {
            return SerializeDictionaryToJsonString(dict);
        }

        /// <summary>
        /// A json string parse to a dictionary
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public static System.Collections.Generic.Dictionary<object, object> ParaseDictionaryFromJson(string json)
        {
            try
            {
                // The deserialized object is cast with 'as', so anything that is not exactly
                // Dictionary<object, object>, or any parse error, yields null.
                return JsonConvert.DeserializeObject(json, typeof(System.Collections.IDictionary)) as System.Collections.Generic.Dictionary<object, object>;
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Parse content of String to a jsoj
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static JObject ParseJson(string str)
        {
            try
            {
                // Null or empty text gives null. JSON whose root is not an object, such as an
                // array, makes JObject.Parse throw and also gives null.
                if (!string.IsNullOrEmpty(str))
                {
                    return JObject.Parse(str);
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        public static string SerializeNameValueCollectionToJsonString(NameValueCollection nvc)
        {
            // Keys become JSON property names; a key with one value serializes as a string, and
            // one with several as an array, for example {"a":"1","b":["2","3"]}.
            return SerializeDictionaryToJsonString(Utils.NameValueCollectionToDictionary(nvc));
        }

        public static string SerializeDictionaryToJsonString(System.Collections.Generic.Dictionary<object, object> dict)
        {
            return JsonConvert.SerializeObject(dict);
        }

        public static string SerializeObjectToJsonString(object obj)
        {
            return JsonConvert.SerializeObject(obj);
        }

        public static object GetJsonValueFromKey(JObject json, string key, object default_value = null)
        {
            try
            {
                if (json != null && json[key] != null)
                {
                    // The token's ToString is returned, not the token: a string value comes back
                    // without quotes, and a nested object comes back as indented JSON text.
                    return json[key].ToString();
                }
            }
            catch (Exception)
            {
            }

            return default_value;
        }

        /// <summary>
        /// Get a value by keys in specified json
        /// </summary>
        /// <param name="json"></param>
        /// <param name="keys"></param>
        /// <returns></returns>
        public static string GetJsonValueFromKey(object json, string[] keys, string default_value = null)
        {
            try
            {
                if (keys != null)
                {
                    foreach (var key in keys)
                    {
                        // The walk continues only while the current value's type name is JObject
                        // and the key is present. A JArray, a JValue or a missing key stops it and
                        // returns default_value.
                        if (json.GetType().Name == "JObject")
                        {
                            json = ((JObject)json)[key];
                            if (json != null)
                            {
                                continue;
                            }
                        }

                        return default_value;
                    }

                    // With {"a":{"b":1}}, keys ["a","b"] give "1", while ["a","b","c"] gives
                    // default_value because the value 1 is not a JObject. An empty key array
                    // returns json.ToString() of the input, and a null json throws into the catch,
                    // giving default_value.
                    return json.ToString();
                }
            }
            catch (Exception)
            {
            }

            return default_value;
        }

        /// <summary>
        /// Get a value by keys in specified json
        /// </summary>
        /// <param name="json"></param>
        /// <param name="keys"></param>
        /// <returns></returns>
        public static object GetJsonValueFromKey(object json, string[] keys)
        {
            // A call with only json and keys binds to this overload rather than the string one,
            // because C# prefers the candidate that needs no optional argument.
            try
            {
                if (json != null && keys != null)
                {
                    foreach (var key in keys)
                    {
                        if (json.GetType().Name == "JObject")
                        {
                            json = ((JObject)json)[key];
                            if (json == null)
                            {
                                return null;
                            }
                        }
                        else
                        {
                            // Unlike the string overload, reaching a non-object before the keys
                            // run out returns that value rather than a default. With
                            // {"a":{"b":1}}, ["a","b","c"] returns the JValue 1.
                            return json;
                        }
                    }

                    return json;
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Into Dictionary Object From NameValueCollection
        /// </summary>
        /// <param name="nvc"></param>
        /// <param name="handleMultipleValuesPerKey">Process  multiple values that use same key</param>
        /// <returns></returns>
        public static System.Collections.Generic.Dictionary<object, object> NameValueCollectionToDictionary(NameValueCollection nvc, bool handleMultipleValuesPerKey = true)
        {
            System.Collections.Generic.Dictionary<object, object> result = new System.Collections.Generic.Dictionary<object, object>();
            try
            {
                if (nvc != null && nvc.Count > 0)
                {
                    // Entries added with a null key are skipped. Any exception ends the loop but
                    // still returns the entries added so far.
                    foreach (string key in nvc.Keys)
                    {
                        if (key != null)
                        {
                            if (handleMultipleValuesPerKey)
                            {
                                // With handleMultipleValuesPerKey, a key holding "1" and "2" maps
                                // to a string array. A single value stays a plain string.
                                string[] values = nvc.GetValues(key);
                                if (values.Length == 1)
                                {
                                    result.Add(key, values[0]);
                                }
                                else
                                {
                                    result.Add(key, values);
                                }
                            }
                            else
                            {
                                // The indexer returns all values of a key joined with commas, so
                                // "1" and "2" become "1,2".
                                result.Add(key, nvc[key]);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            return result;
        }

        public static string ParseQueryStringFromNameValueCollection(NameValueCollection Params)
        {
            try
            {
                System.Collections.Generic.List<string> list = new System.Collections.Generic.List<string>();
                // Enumerating a NameValueCollection yields its keys. Keys are written as they are,
                // and only values are escaped.
                foreach (string key in Params)
                {
                    // For example, {q:"a b"} gives "q=a%20b", and a multi-valued key is escaped as
                    // its comma-joined text ("1,2" gives "1%2C2"). A null value makes
                    // EscapeDataString throw, and the whole result becomes an empty string.
                    list.Add(key + "=" + System.Uri.EscapeDataString(Params[key]));
                }

                return string.Join("&", list.ToArray());
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        public static string ParseQueryStringFromDictionary(System.Collections.Generic.Dictionary<object, object> Params)
        {
            try
            {
                System.Collections.Generic.List<string> list = new System.Collections.Generic.List<string>();
                // Each key is cast to string, so a non-string key throws InvalidCastException, and
                // the catch returns an empty string.
                foreach (string key in Params.Keys)
                {
                    list.Add(key + "=" + System.Uri.EscapeDataString(Params[key].ToString()));
                }

                return string.Join("&", list.ToArray());
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Get value from a dictionary
        /// </summary>
        /// <param name="dict"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static object GetValueFromDictionary(System.Collections.Generic.Dictionary<object, object> dict, string key, object default_value = null)
        {
            try
            {
                if (dict != null)
                {
                    // A null key makes ContainsKey throw, and the catch returns default_value.
                    if (dict.ContainsKey(key))
                    {
                        return dict[key];
                    }
                }
            }
            catch (Exception)
            {

            }

            return default_value;
        }

        /// <summary>
        /// Get Value From NameValueCollection
        /// </summary>
        /// <param name="nvc"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static string GetValueFromNameValueCollection(NameValueCollection nvc, string key, string default_value = "")
        {
            if (nvc != null)
            {
                // A key stored with a null value looks the same as a missing key, and both return
                // default_value.
                if (nvc[key] != null)
                {
                    return nvc[key];
                }
            }

            return default_value;
        }

        public static string GetFileContent(string FileName)
        {
            try
            {
                if (File.Exists(FileName))
                {
                    // ReadAllText reads UTF-8 unless a byte-order mark names another encoding. A
                    // missing or unreadable file gives an empty string.
                    return File.ReadAllText(FileName);
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Compute MD5 Of A File
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        public static string ComputeFileMD5(string filePath)
        {
            if (!System.IO.File.Exists(filePath))
                return "";
            try
            {
                // The file is opened read-only. Any I/O or hashing error returns an empty string,
                // just as a missing file does.
                using (System.IO.FileStream f = new System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    System.Security.Cryptography.MD5 cal = System.Security.Cryptography.MD5.Create();
                    byte[] data = cal.ComputeHash(f);
                    cal.Clear();
                    System.Text.StringBuilder result = new System.Text.StringBuilder();
                    for (int i = 0; i < data.Length; i++)
                        result.Append(data[i].ToString("x2"));
                    return result.ToString();
                }
            }
            catch
            {
            }

            return "";
        }

        public static string GetStringFromStream(Stream stream)
        {
            try
            {
                if (stream != null)
                {
                    // Reading starts at the stream's current position, not at its start, and the
                    // text is decoded as UTF-8.
                    return new StreamReader(stream, Encoding.UTF8).ReadToEnd();
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Get String From Stream With Encode
        /// </summary>
        /// <param name="gizpStream"></param>
        /// <returns></returns>
        public static string GetGZipStringFromStream(Stream gizpStream)
        {
            try
            {
                if (gizpStream != null)
                {
                    // Disposing the GZipStream also closes gizpStream, so the caller's stream
                    // cannot be used after this call.
                    using (GZipStream decompressStream = new GZipStream(gizpStream, CompressionMode.Decompress))
                    {
                        using (StreamReader reader = new StreamReader(decompressStream))
                        {
                            return reader.ReadToEnd();
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            return string.Empty;
        }

        /// <summary>
        /// Get String From Stream With Encode
        /// </summary>
        /// <param name="gizpStream"></param>
        /// <returns></returns>
        public static Stream DecompressGZipromStream(Stream gizpStream)
        {
            try
            {
                if (gizpStream != null)
                {
                    using (GZipStream decompressStream = new GZipStream(gizpStream, CompressionMode.Decompress))
                    {
                        // The decompressed bytes are copied into memory because disposing the
                        // GZipStream closes the source stream.
                        MemoryStream decompressed = new MemoryStream();
                        decompressStream.CopyTo(decompressed);
                        // Position is rewound so the caller reads from the first byte. The caller
                        // owns the returned MemoryStream, and the input stream has been closed.
                        decompressed.Position = 0;

                        return decompressed;
                    }
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// Get a MD5 Hash String Randomly
        /// </summary>
        /// <returns></returns>
        public static string GetRandomMd5Hash()
        {
            try
            {
                // The current file time, a new GUID and a random int are concatenated, then hashed
                // to 32 lowercase hex characters.
                var now = DateTime.Now;
                var fmtsec = now.ToFileTimeUtc();
                string strFmtCurrentMSecs = fmtsec.ToString();
                var guidStr = Guid.NewGuid().ToString();
                var rand = new Random();
                var randomValueLong = rand.Next(Int32.MinValue, Int32.MaxValue);
                return Zenvitor.CommUtilities.Services.Helper.Utils.MD5(strFmtCurrentMSecs + guidStr + randomValueLong.ToString(), 32).ToLower();
            }
            catch (Exception)
            {
                // If building the combined text fails, only a new GUID is hashed, so a
                // 32-character value is still returned.
                return Zenvitor.CommUtilities.Services.Helper.Utils.MD5(Guid.NewGuid().ToString(), 32).ToLower();
            }
        }

        // 基于 Unix 起始时间的时间戳
        public static long GetTimestamp()
        {
            DateTime dateStart = new DateTime(1970, 1, 1);
            // DateTime.Now is local time and dateStart has unspecified kind, so this counts
            // seconds on the local clock, not UTC. The cast truncates fractional seconds toward
            // zero.
            return (long)(System.DateTime.Now - dateStart).TotalSeconds;
        }

        // 根据传入的 datetime 获取时间戳
        public static long GetTimestamp(System.DateTime Datetime, bool Utc = false)
        {
            DateTime dateStart = new DateTime(1970, 1, 1);
            if (Utc)
            {
                // ToUniversalTime treats Local and Unspecified values as local time. On a UTC+8
                // machine, 08:00 local on the start day gives 28800 with Utc false and 0 with Utc
                // true.
                Datetime = Datetime.ToUniversalTime();
            }
            return (long)(Datetime - dateStart).TotalSeconds;
        }

        public static bool Is64BitOperatingSystem()
        {
            return Environment.Is64BitOperatingSystem;
        }

        /// <summary>
        /// Get Language is using by OS
        /// </summary>
        /// <returns></returns>
        public static string GetOSLanguage()
        {
            string currentCulture = string.Empty;
            try
            {
                // The invariant culture has an empty name, which falls through to the installed UI
                // culture and then to "en-US".
                currentCulture = Thread.CurrentThread.CurrentCulture.Name;
            }
            catch (Exception)
            {
            }

            if (string.IsNullOrEmpty(currentCulture))
            {
                try
                {
                    currentCulture = CultureInfo.InstalledUICulture.Name;
                }
                catch (Exception)
                {
                }
            }

            if (string.IsNullOrEmpty(currentCulture))
            {
                currentCulture = "en-US";
            }

            return currentCulture;
        }

        /// <summary>
        /// Get Header Value of[Accept-Language]
        /// </summary>
        /// <returns></returns>
        public static string GetHttpAcceptLanguage(bool withKey = true)
        {
            string currentCulture = "en-US";
            string currentUICulture = "en-US";
            try
            {
                // If the first read succeeds and the second throws, the header mixes the real
                // culture with the "en-US" default. For example, the header might read
                // "Accept-Language: zh-CN;q=1.0,en-US;q=0.8".
                currentCulture = Thread.CurrentThread.CurrentCulture.Name;
                currentUICulture = CultureInfo.InstalledUICulture.Name;
            }
            catch (Exception)
            {
            }

            if (withKey)
            {
                return string.Format("Accept-Language: {0};q=1.0,{1};q=0.8", currentCulture, currentUICulture);
            }
            else
            {
                return string.Format("{0};q=1.0,{1};q=0.8", currentCulture, currentUICulture);
            }
        }

        /// <summary>
        /// Get RegionInfos of current OS
        /// </summary>
        /// <returns></returns>
        public static string GetRegionCode()
        {
            // Nothing here is guarded, so a missing registry key or value throws
            // NullReferenceException to the caller.
            RegistryKey rkey = Registry.CurrentUser.OpenSubKey("Control Panel\\International\\Geo");
            String geoID = rkey.GetValue("Nation").ToString();

            // The Nation value is parsed as a GeoId and matched against the region of each
            // specific culture. If no region matches, FirstOrDefault gives null and reading
            // TwoLetterISORegionName throws.
            string regionCode = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
                    .Select(x => new RegionInfo(x.ToString()))
                    .FirstOrDefault(r => r.GeoId == int.Parse(geoID)).TwoLetterISORegionName;

            return regionCode;
        }

        [DllImport("Kernel32.dll", EntryPoint = "GetSystemWow64Directory")]
        private static extern int GetSystemWow64Directory(string lpBuffer, int uSize);
    }
}
