/*
 * Collects static helpers for a desktop client: finding a free loopback TCP port, file and
 * directory I/O, embedded resource lookup, culture and Accept-Language strings, JSON and
 * query-string conversion, regex extraction, Unix-time conversion, MD5 and HMAC-SHA1 digests, DES
 * string encryption, per-user registry access, hosts-file cleanup and email or phone checks. Many
 * methods catch every exception and hand back a fallback (null, empty string, a default or the
 * input itself) instead of throwing. CombineUrlWithQuery chains the query helpers: it parses the
 * URL, turns its query into a dictionary, merges the new pairs, then rebuilds the string. The DES
 * helpers share GetDesKey, which turns any password into eight letters used as both key and IV.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using Microsoft.Win32;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Zenvitor.CommUtilities.Base.V2.Helpers
{
    /// <summary>
    /// A static-only container with no instance state. Members can be called in any order; the only
    /// shared value is the constant fallback password used by GetDesKey.
    /// </summary>
    public class Utils
    {
        /// <summary>
        /// Win32 GetSystemWow64Directory copies the path of the 32-bit system directory into the
        /// buffer and returns its length, or 0 when the system has no WOW64 layer.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("Kernel32.dll")]
        private static extern int GetSystemWow64Directory(string lpBuffer, int uSize);

        /// <summary>
        /// Passing null makes the overload below ask the OS for any free ephemeral port instead of
        /// trying a given list.
        /// </summary>
        public static int GetRandomUnusedPort()
        {
            return GetRandomUnusedPort(null);
        }

        /// <summary>
        /// 获取随机未使用的端口
        /// </summary>
        /// <param name="Ports"></param>
        /// <returns></returns>
        public static int GetRandomUnusedPort(int[] Ports)
        {
            try
            {
                // A non-null array, even an empty one, limits the search to the listed ports. An
                // empty array skips the loop and ends at the 54321 fallback, not at an OS-chosen
                // port.
                if (Ports != null)
                {
                    foreach (int Port in Ports)
                    {
                        try
                        {
                            // Binding fails with a SocketException when the port is already in
                            // use. That failure is swallowed and the next port in the list is
                            // tried.
                            TcpListener TcpListener = new TcpListener(IPAddress.Loopback, Port);
                            TcpListener.Start();
                            // The port is read back from the bound endpoint rather than returned
                            // as given, so a 0 inside the list also yields the real port the OS
                            // assigned.
                            int _Port_ = ((IPEndPoint)TcpListener.LocalEndpoint).Port;
                            // Stopping releases the socket so the caller can bind the same port
                            // afterwards.
                            TcpListener.Stop();
                            return _Port_;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                else
                {
                    // The bound is inclusive, so there are up to 11 attempts (i = 0..10) before
                    // falling through to 54321.
                    for (int i = 0; i <= 10; i++)
                    {
                        try
                        {
                            // Port 0 tells the OS to pick any free ephemeral port.
                            TcpListener TcpListener = new TcpListener(IPAddress.Loopback, 0);
                            TcpListener.Start();
                            int _Port_ = ((IPEndPoint)TcpListener.LocalEndpoint).Port;
                            TcpListener.Stop();
                            return _Port_;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // Reached only when every attempt threw. For example, Ports = {80, 443} with both busy
            // returns 54321.
            return 54321;
        }

        /// <summary>
        /// 创建文件夹
        /// </summary>
        /// <param name="dir"></param>
        /// <param name="defaultDir"></param>
        public static void CreateDirectory(string dir, string defaultDir = "")
        {
            // An empty or null dir falls back to defaultDir. When both are empty, nothing is
            // created and no error is raised.
            if (string.IsNullOrEmpty(dir))
            {
                dir = defaultDir;
            }
            // Creation errors such as an invalid path or denied access are swallowed. Callers that
            // need the folder must check Directory.Exists afterwards.
            if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir))
            {
                try
                {
                    Directory.CreateDirectory(dir);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// 删除文件
        /// </summary>
        /// <param name="file"></param>
        public static void DeleteFile(string file)
        {
            // All failures are swallowed. The file may still exist afterwards, and no result is
            // returned to show this.
            try
            {
                if (!string.IsNullOrEmpty(file) && File.Exists(file))
                {
                    try
                    {
                        // Attributes are reset to Normal first because File.Delete refuses
                        // read-only files. This step is guarded on its own so that a failure here
                        // still lets the delete be tried.
                        SetFileAttributes(file, FileAttributes.Normal);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        // Deleting a file that is open in another process fails here silently.
                        File.Delete(file);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// 修改文件属性
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="fileAttributes"></param>
        public static void SetFileAttributes(string fileName, FileAttributes fileAttributes)
        {
            try
            {
                // Missing files are ignored rather than created.
                if (System.IO.File.Exists(fileName))
                {
                    // The whole attribute set is replaced, not merged. For example, a file marked
                    // ReadOnly|Hidden that is given Normal ends up with neither flag.
                    if (System.IO.File.GetAttributes(fileName) != fileAttributes)
                    {
                        System.IO.File.SetAttributes(fileName, fileAttributes);
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// 打开文件
        /// </summary>
        /// <param name="file"></param>
        public static void OpenFile(string file)
        {
            // The path is handed to Process.Start. No process handle is returned, and a missing
            // file or a missing association is swallowed.
            if (!string.IsNullOrEmpty(file))
            {
                try
                {
                    System.Diagnostics.Process.Start(file);
                }
                catch (System.Exception)
                {
                }
            }
        }

        /// <summary>
        /// 写入文本内容到文件
        /// </summary>
        /// <param name="file"></param>
        /// <param name="content"></param>
        public static bool WriteFile(string file, string content)
        {
            // Returns true only when the text was written; any failure, including a null path,
            // gives false.
            try
            {
                // For a bare file name such as "a.txt" the directory is "". Directory.Exists("")
                // is false, and CreateDirectory ignores an empty path, so the file is written
                // relative to the current directory.
                string dir = Path.GetDirectoryName(file);
                if (!Directory.Exists(dir))
                {
                    CreateDirectory(dir);
                }
                // WriteAllText overwrites any existing file and, in this overload, encodes as
                // UTF-8 without a BOM.
                System.IO.File.WriteAllText(file, content);
                return true;
            }
            catch (System.Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// 写入内容到文件
        /// </summary>
        /// <param name="file"></param>
        /// <param name="Stream"></param>
        /// <returns></returns>
        public static bool WriteFile(string file, Stream stream)
        {
            // A null stream or an empty path returns false without touching the stream.
            try
            {
                if (stream != null && !string.IsNullOrEmpty(file))
                {
                    // The using block disposes the caller's stream, so the caller must not use it
                    // after this call, whether or not the write succeeded.
                    using (stream)
                    {
                        // The buffer is exactly stream.Length bytes, because (Length - 1) + 1
                        // equals Length. The stream must support Length (be seekable), and reading
                        // starts at its current position, not at 0.
                        byte[] buffer = new byte[(stream.Length - 1) + 1];
                        // Convert.ToInt32 throws for streams over int.MaxValue bytes. That
                        // exception is caught and turns into a false result.
                        stream.Read(buffer, 0, Convert.ToInt32(stream.Length));
                        System.IO.File.WriteAllBytes(file, buffer);
                        return true;
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// 从新字程序集获取资源
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="assembly"></param>
        /// <returns></returns>
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        public static Stream GetResource(string fileName, Assembly assembly = null)
        {
            // The caller's assembly is resolved here. NoInlining keeps the JIT from folding this
            // method into its caller, which would change what GetCallingAssembly reports.
            if (assembly == null)
            {
                assembly = Assembly.GetCallingAssembly();
            }
            // A null namespace makes the overload below use the assembly's simple name as the
            // resource prefix.
            return GetResource(fileName, assembly, null);
        }

        /// <summary>
        /// 从新字程序集获取资源
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="assembly"></param>
        /// <param name="defaultNamespace"></param>
        /// <returns></returns>
        public static Stream GetResource(string fileName, Assembly assembly, string defaultNamespace)
        {
            try
            {
                // When this overload is called directly with a null assembly, the assembly of
                // whoever called it is used.
                if (assembly == null)
                {
                    assembly = Assembly.GetCallingAssembly();
                }
                string _defaultNamespace_ = defaultNamespace;
                if (_defaultNamespace_ == null)
                {
                    // Embedded resource names usually start with the default namespace followed by
                    // dotted folder names. For example, assembly "MyLib" with fileName
                    // "Images.logo.png" gives "MyLib.Images.logo.png".
                    _defaultNamespace_ = assembly.GetName().Name;
                }
                string resourceName = string.Format("{0}.{1}", _defaultNamespace_, fileName);
                string[] manifestResourceNames = assembly.GetManifestResourceNames();
                // GetManifestResourceStream returns null when no resource has this exact,
                // case-sensitive name. A null result therefore means either a missing resource or
                // a caught exception; it is the caller's job to dispose a returned stream.
                return assembly.GetManifestResourceStream(resourceName);
            }
            catch (System.Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// 把Stream转为Byte[]
        /// </summary>
        /// <param name="memoryStream"></param>
        /// <returns></returns>
        public static byte[] StreamToByte(Stream memoryStream)
        {
            // Rewinds to position 0 so the whole stream is copied whatever its current position.
            // The stream must be seekable and non-null, since nothing is caught here; it is left
            // open with its position at the end.
            byte[] bytes = new byte[memoryStream.Length];
            memoryStream.Seek(0, System.IO.SeekOrigin.Begin);
            memoryStream.Read(bytes, 0, bytes.Length);
            return bytes;
        }

        /// <summary>
        /// 获取操作系统是否为64位
        /// </summary>
        /// <returns></returns>
        public static bool Is64BitOperatingSystem()
        {
            // Reports the OS bitness, not the process bitness, so a 32-bit process on 64-bit
            // Windows still gets true.
            return Environment.Is64BitOperatingSystem;
        }

        /// <summary>
        /// 获取操作系统的语言
        /// </summary>
        /// <returns></returns>
        public static string GetOSLanguage()
        {
            // Checks three sources in turn: the current thread's culture, then the installed UI
            // culture, then "en-US". The invariant culture has an empty Name, so it falls through
            // to the next source.
            string language = string.Empty;

            try
            {
                language = System.Threading.Thread.CurrentThread.CurrentCulture.Name;
            }
            catch (System.Exception)
            {
            }

            if (string.IsNullOrEmpty(language))
            {
                try
                {
                    language = System.Globalization.CultureInfo.InstalledUICulture.Name;
                }
                catch (System.Exception)
                {
                }
            }

            if (string.IsNullOrEmpty(language))
            {
                language = "en-US";
            }

            return language;
        }

        /// <summary>
        /// 获取http请求的语言
        /// </summary>
        /// <param name="withKey"></param>
        /// <returns></returns>
        public static string GetHttpAcceptLanguage(bool withKey = true)
        {
            // Both parts start as "en-US". If reading the thread culture throws, the installed
            // culture line is skipped and both parts keep the default.
            string acceptLanguage = "en-US";
            string language = "en-US";
            try
            {
                acceptLanguage = System.Threading.Thread.CurrentThread.CurrentCulture.Name;
                language = System.Globalization.CultureInfo.InstalledUICulture.Name;
            }
            catch (System.Exception)
            {
            }
            if (withKey)
            {
                // For example, thread culture zh-CN and installed culture en-US give
                // "Accept-Language: zh-CN;q=1.0,en-US;q=0.8". When both cultures match, the same
                // tag simply appears twice.
                return string.Format("Accept-Language: {0};q=1.0,{1};q=0.8", acceptLanguage, language);
            }
            else
            {
                // Same value without the header name, for APIs that set the header name
                // themselves.
                return string.Format("{0};q=1.0,{1};q=0.8", acceptLanguage, language);
            }
        }

        /// <summary>
        /// Only CRLF pairs are removed; a lone \r or \n is kept. EscapeUriString then
        /// percent-encodes spaces and non-ASCII characters but leaves reserved characters such as
        /// &amp; and #. A null input throws.
        /// </summary>
        internal static string EscapeJsonCharacters(string InputString)
        {
            InputString = InputString.Replace("\r\n", "");
            return Uri.EscapeUriString(InputString);
        }

        public static string SerializeNameValueCollectionToJsonString(NameValueCollection nvc)
        {
            // Repeated keys turn into JSON arrays. For example, a=1&a=2&b=3 gives
            // {"a":["1","2"],"b":"3"}.
            return SerializeDictionaryToJsonString(NameValueCollectionToDictionary(nvc, true));
        }

        public static string SerializeDictionaryToJsonString(Dictionary<object, object> dict)
        {
            
           // Json.NET writes each dictionary key using its string form. A null dictionary
           // serializes to the text null.
           return JsonConvert.SerializeObject(dict);
        }
        public static string SerializeObjectToJsonString(Object obj)
        {

            return JsonConvert.SerializeObject(obj);
        }
        /// <summary>
        /// 生成JSON类型的数据 （已弃用，使用SerializeNameValueCollectionToJsonString替代）
        /// </summary>
        /// <param name="nvc"></param>
        /// <returns></returns>
        public static string ParaseJsonFromNameValueCollection(NameValueCollection nvc)
        {
            // Kept under the old name; forwards unchanged.
            return SerializeNameValueCollectionToJsonString(nvc);
        }

        /// <summary>
        /// 生成JSON类型的数据 （已弃用，使用SerializeDictionaryToJsonString替代）
        /// </summary>
        /// <param name="dict"></param>
        /// <returns></returns>
        public static string ParaseJsonFromDictionary(Dictionary<object, object> dict)
        {
            // Kept under the old name; forwards unchanged.
            return SerializeDictionaryToJsonString(dict);
        }

        public static Dictionary<object, object> ParaseDictionaryFromJson(string json)
        {
            try
            {
                // The as-cast yields null when Json.NET builds something other than
                // Dictionary<object, object>. Malformed JSON also yields null, so a null result
                // does not say which of the two happened.
                return JsonConvert.DeserializeObject(json, typeof(IDictionary)) as Dictionary<object, object>;
            }
            catch (System.Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// 解析JSON 仅支持两层的JSON
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static JObject ParseJson(string str)
        {
            try
            {
                // Null or empty input returns null without parsing. JObject.Parse also throws when
                // the top level is not an object, such as an array, and that likewise gives null.
                // This code puts no limit on nesting depth.
                if (!string.IsNullOrEmpty(str))
                {
                    return JObject.Parse(str);
                }
            }
            catch (System.Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// 从JSON中获取值 仅支持两层结构的JSON
        /// </summary>
        /// <param name="json"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static object GetJsonValueFromKey(JObject json, string key, object default_value = null)
        {
            try
            {
                // A missing key makes the JObject indexer return null, so default_value is used. A
                // present value is always turned into a string: string tokens come back without
                // quotes, {"ok":true} gives "True", and nested objects come back as indented JSON
                // text.
                if (json != null && json[key] != null)
                {
                    return json[key].ToString();
                }
            }
            catch (System.Exception)
            {
            }
            return default_value;
        }


        /// <summary>
        /// 从JSON中获取值 仅支持两层结构的JSON
        /// </summary>
        /// <param name="json"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static string GetJsonValueFromKey(object json, string[] keys, string default_value = null)
        {
            // Walks the keys as a path, and every step must land on a JObject. For example,
            // {"a":{"b":5}} with keys ["a","b"] gives "5", while ["a","b","c"] reaches the number
            // at "c" and returns default_value. An empty keys array returns json.ToString() of the
            // input, and a null json is caught and gives the default. A call with only two
            // arguments binds to the next overload, because C# prefers the candidate that needs no
            // defaulted parameter.
            try
            {
                if (keys != null)
                {
                    foreach (string key in keys)
                    {
                        if (json.GetType().Name == "JObject")
                        {
                            json = ((JObject)json)[key];
                            // A missing key along the path ends the walk with the default.
                            if (json == null)
                            {
                                return default_value;
                            }
                        }
                        else
                        {
                            return default_value;
                        }
                    }
                    // The final token becomes a string, so objects and arrays come back as JSON
                    // text.
                    return json.ToString();
                }
            }
            catch (Exception)
            {
            }
            return default_value;
        }


        /// <summary>
        /// 从JSON中获取值 仅支持两层结构的JSON
        /// </summary>
        /// <param name="json"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static object GetJsonValueFromKey(object json, string[] keys)
        {
            // Returns the JToken itself rather than a string. When the walk meets a non-object
            // before the keys run out, that token is returned early. For example, {"a":{"b":5}}
            // with ["a","b","c"] returns the value 5 instead of null. A missing key in the middle
            // leaves json null, the next GetType call throws, and the catch returns null.
            try
            {
                if (json != null && keys != null)
                {
                    foreach (string key in keys)
                    {
                        if (json.GetType().Name == "JObject")
                        {
                            json = ((JObject)json)[key];
                        }
                        else
                        {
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
        /// NameValueCollection转化为Dictionary
        /// </summary>
        /// <param name="nvc"></param>
        /// <param name="handleMultipleValuesPerKey"></param>
        /// <returns></returns>
        public static Dictionary<object, object> NameValueCollectionToDictionary(NameValueCollection nvc, bool handleMultipleValuesPerKey = true)
        {
            // Always returns a dictionary, never null. It is empty for a null or empty collection,
            // and partly filled when an exception stops the loop.
            Dictionary<object, object> _Dictionary = new Dictionary<object, object>();
            try
            {
                if (nvc != null && nvc.Count > 0)
                {
                    // HttpUtility.ParseQueryString files a part without "=", such as "abc", under
                    // a null key. Such entries are skipped here.
                    foreach (string key in nvc.Keys)
                    {
                        if (key != null)
                        {
                            if (handleMultipleValuesPerKey)
                            {
                                string[] values = nvc.GetValues(key);
                                // GetValues keeps repeated keys apart. A single value is stored as
                                // a string and several as a string[]; later code checks for
                                // string[] to expand them.
                                if (values.Length == 1)
                                {
                                    _Dictionary.Add(key, values[0]);
                                }
                                else
                                {
                                    _Dictionary.Add(key, values);
                                }
                            }
                            else
                            {
                                // The indexer joins repeated values with commas. For example,
                                // a=1&a=2 gives "1,2" here instead of an array.
                                _Dictionary.Add(key, nvc[key]);
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return _Dictionary;
        }

        /// <summary>
        /// 生成QueryString类型的数据
        /// </summary>
        /// <param name="nvc"></param>
        /// <returns></returns>
        public static string ParseQueryStringFromNameValueCollection(NameValueCollection Params)
        {
            // Keys are written as they are; only the values are escaped. A null value makes
            // EscapeDataString throw, and the whole result becomes "". Repeated keys arrive
            // comma-joined, so a=1&a=2 gives "a=1%2C2".
            try
            {
                List<string> List = new List<string>();
                foreach (string key in Params)
                {
                    List.Add(key + "=" + Uri.EscapeDataString(Params[key]));
                }
                return string.Join("&", List.ToArray());
            }
            catch (Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 生成QueryString类型的数据
        /// </summary>
        /// <param name="dict"></param>
        /// <returns></returns>
        public static string ParseQueryStringFromDictionary(Dictionary<object, object> Params)
        {
            // Keys must be strings, because the foreach casts them; any other key type throws and
            // gives "". A string[] value expands into repeated pairs, so {a:["1","2"]} gives
            // "a=1&a=2". A null value throws on ToString and also gives "".
            try
            {
                List<string> List = new List<string>();
                foreach (string key in Params.Keys)
                {
                    string[] values = Params[key] as string[];
                    if (values == null)
                    {
                        values = new string[] { Params[key].ToString() };
                    }
                    foreach (string value in values)
                    {
                        List.Add(Uri.EscapeDataString(key) + "=" + Uri.EscapeDataString(value));
                    }
                }
                return string.Join("&", List.ToArray());
            }
            catch (Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 转换QueryString类型的数据为Dictionary
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static Dictionary<object, object> ParseQueryStringToDictionary(string str)
        {
            try
            {
                // ParseQueryString drops a leading '?' and URL-decodes the names and values, so a
                // raw Uri.Query can be passed straight in. A null string throws and yields an
                // empty dictionary.
                NameValueCollection nvc = HttpUtility.ParseQueryString(str);
                return NameValueCollectionToDictionary(nvc);
            }
            catch (System.Exception)
            {
            }
            return new Dictionary<object, object>();
        }

        /// <summary>
        /// 转换QueryString类型的数据为NameValueCollection
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public static NameValueCollection ParseQueryStringToNameValueCollection(string str)
        {
            try
            {
                // A null string yields an empty collection rather than null.
                return HttpUtility.ParseQueryString(str);
            }
            catch (System.Exception)
            {
            }
            return new NameValueCollection();
        }

        /// <summary>
        /// 获取Dictionary变量的值
        /// </summary>
        /// <param name="dict"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static object GetValueFromDictionary(Dictionary<object, object> dict, string key, object default_value = null)
        {
            try
            {
                // Lookup uses object equality, so the string "1" does not find a boxed int key 1.
                // A null key makes ContainsKey throw, and the catch returns the default.
                if (dict != null && dict.ContainsKey(key))
                {
                    return dict[key];
                }
            }
            catch (System.Exception)
            {
            }
            return default_value;
        }

        /// <summary>
        /// 获取NameValueCollection变量的值
        /// </summary>
        /// <param name="dict"></param>
        /// <param name="key"></param>
        /// <param name="default_value"></param>
        /// <returns></returns>
        public static string GetValueFromNameValueCollection(NameValueCollection nvc, string key, string default_value = "")
        {
            // Repeated keys come back comma-joined. A key that is present with a null value is
            // treated the same as a missing one.
            if (nvc != null && nvc[key] != null)
            {
                return nvc[key];
            }
            return default_value;
        }

        /// <summary>
        /// 合并Url和Query
        /// </summary>
        /// <param name="url"></param>
        /// <param name="query"></param>
        /// <returns></returns>
        public static string CombineUrlWithQuery(string url, string query)
        {
            // The Uri constructor here only checks the input. A relative or malformed URL throws
            // and is returned unchanged. Existing query values win, because overwrite stays false.
            try
            {
                new Uri(url);
                NameValueCollection nvc = ParseQueryStringToNameValueCollection(query);
                url = CombineUrlWithQuery(url, nvc);
            }
            catch (System.Exception)
            {
            }
            return url;
        }

        /// <summary>
        /// 合并Url和NameValueCollection
        /// </summary>
        /// <param name="url"></param>
        /// <param name="nvc"></param>
        /// <returns></returns>
        public static string CombineUrlWithQuery(string url, NameValueCollection nvc, bool overwrite = false)
        {
            try
            {
                // ParseUrl returns null for a bad URL. The uri.Query access then throws and the
                // original url is returned.
                Uri uri = ParseUrl(url);
                // Uri.Query starts with '?', which ParseQueryString removes. Existing values are
                // URL-decoded at this point.
                Dictionary<object, object> dict = ParseQueryStringToDictionary(uri.Query);
                // A null key in nvc makes the ContainsKey call below throw. That aborts the whole
                // merge and returns the original url.
                string[] keys = nvc.AllKeys;
                foreach (string key in keys)
                {
                    string value = nvc[key];
                    if (dict.ContainsKey(key))
                    {
                        // A repeated key holds a string[], whose ToString is never empty. Such
                        // keys are therefore replaced only when overwrite is set, and then by a
                        // single string.
                        if (string.IsNullOrEmpty(dict[key].ToString()))
                        {
                            //为空 则用nvc的值替换
                            dict[key] = value;
                        }
                        else if (overwrite)
                        {
                            dict[key] = value;
                        }
                    }
                    else
                    {
                        dict.Add(key, value);
                    }
                }

                // Uri.Fragment already includes '#'. Trimming and adding it back guarantees
                // exactly one.
                string fragment = uri.Fragment;
                if (!string.IsNullOrEmpty(fragment))
                {
                    fragment = "#" + fragment.TrimStart('#');
                }
                string urlQuery = ParseQueryStringFromDictionary(dict);
                // The query is re-encoded with EscapeDataString, so its spelling can change. For
                // example, "q=a+b" decodes to "a b" and comes back as "q=a%20b". When the merged
                // query is empty, the result ends in "?". User info in the URL is dropped, because
                // only the host is written.
                url = string.Format("{0}?{1}{2}", GetUrlFullAbsolutePath(uri), urlQuery, fragment);
            }
            catch (System.Exception)
            {
            }
            return url;
        }


        /// <summary>
        /// 转换URL字符串为Uri对象
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static Uri ParseUrl(string url)
        {
            try
            {
                // Null, empty, relative or malformed input returns null rather than throwing.
                if (!string.IsNullOrEmpty(url))
                {
                    return new Uri(url);
                }
            }
            catch (System.Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// 获取URL的绝对路径(除去Fragment和Query)
        /// </summary>
        /// <param name="uri"></param>
        /// <returns></returns>
        public static string GetUrlFullAbsolutePath(Uri uri)
        {
            try
            {
                string port = string.Empty;
                if (uri.Port != 80 && uri.Port != 443)
                {
                    port = ":" + uri.Port;
                }
                return string.Format("{0}://{1}{2}{3}", uri.Scheme, uri.Host, port, uri.AbsolutePath);
            }
            catch (System.Exception)
            {
            }
            // This line is outside the try, so a null uri throws here instead of returning.
            return uri.ToString();
        }

        /// <summary>
        /// 获取流的字符串
        /// </summary>
        /// <param name="stream"></param>
        /// <returns></returns>
        public static string GetStringFromStream(Stream stream)
        {
            try
            {
                if (stream != null)
                {
                    // Reads from the stream's current position as UTF-8, unless a byte-order mark
                    // says otherwise. The reader is not disposed, so the caller's stream stays
                    // open.
                    StreamReader sr = new StreamReader(stream, Encoding.UTF8);
                    return sr.ReadToEnd();
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        public static string GetFileContent(string FileName)
        {
            try
            {
                // A missing file or a read failure gives "". ReadAllText picks the encoding from a
                // byte-order mark and otherwise uses UTF-8.
                if (File.Exists(FileName))
                {
                    return File.ReadAllText(FileName);
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// Unix时间戳转换为DateTime
        /// </summary>
        /// <param name="time"></param>
        /// <returns></returns>
        public static DateTime ToDateTime(long time)
        {
            // The epoch is created with Unspecified kind, which ToLocalTime treats as UTC. The
            // result is therefore a local time.
            System.DateTime nowTime = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            // Appending seven zeros multiplies the seconds by 10,000,000 ticks per second. For
            // example, 86400 gives 864,000,000,000 ticks, one day after the local epoch. Values
            // too large for long make long.Parse throw, and nothing here catches it.
            long lTime = long.Parse(time + "0000000");
            TimeSpan toNow = new TimeSpan(lTime);
            return nowTime.Add(toNow);
        }

        /// <summary>
        /// DateTime时间格式转换为Unix时间戳格式
        /// </summary>
        /// <param name="dt"> DateTime时间格式</param>
        /// <returns>Unix时间戳格式</returns>
        public static long ConvertDateTimeToLong(DateTime dt)
        {
            // Measures ticks from the same local epoch that ToDateTime uses, so the two methods
            // round-trip at whole seconds.
            System.DateTime dateStart = TimeZone.CurrentTimeZone.ToLocalTime(new System.DateTime(1970, 1, 1));
            TimeSpan toNow = dt.Subtract(dateStart);
            long timeStamp = toNow.Ticks;
            // Removing the last seven digits divides by 10,000,000 and truncates toward zero. For
            // example, 900,000,000 ticks gives 90. A gap under one second leaves seven or fewer
            // digits, so Substring gets a zero or negative length and the call throws.
            timeStamp = long.Parse(timeStamp.ToString().Substring(0, timeStamp.ToString().Length - 7));
            return timeStamp;
        }

        public static int ConvertToInt(string value)
        {
            int val = 0;
            // Any text that is not an integer in the current culture gives 0. For example, "12.5"
            // and null both give 0.
            int.TryParse(value, out val);
            return val;
        }

        public static decimal ConvertToDecimal(string value)
        {
            decimal val = 0;
            // Parsing follows the current culture's decimal separator. Failure gives 0.
            decimal.TryParse(value, out val);
            return val;
        }
        /// <summary>
        /// 判断Object是否已经存在
        /// </summary>
        /// <param name="obj"></param>
        /// <param name="array"></param>
        public static bool InArray(object obj, Array array)
        {
            // Returns false for a null value or array. Equals is virtual, so boxed values compare
            // by value; a boxed int 1 matches 1 but not 1L. A null element met before any match
            // throws on Equals.
            if (array != null && obj != null)
            {
                foreach (object _obj in array)
                {
                    if (_obj == obj || _obj.Equals(obj))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// 合并数组
        /// </summary>
        /// <param name="First"></param>
        /// <param name="Second"></param>
        public static string[] MergerArray(string[] First, string[] Second)
        {
            // The length works out to First.Length + Second.Length, and the second array is copied
            // right after the first. Null arrays throw.
            string[] arr = new string[(First.Length + (Second.Length - 1)) + 1];
            First.CopyTo(arr, 0);
            Second.CopyTo(arr, First.Length);
            return arr;
        }

        public static bool IsNumeric(string value)
        {
            // The sign, the digits and the single dot are all optional, so "", "+" and "." also
            // match. "1.5" matches, but "1e3" and "1,000" do not. \d also accepts non-ASCII
            // Unicode digits, and a null value throws.
            return Regex.IsMatch(value, @"^[+-]?\d*[.]?\d*$");
        }

        public static bool IsUNumeric(string value)
        {
            // Accepts only ASCII digits 0-9; the empty string also matches.
            return Regex.IsMatch(value, @"^[0-9]*$");
        }

        /// <summary>
        /// 使用正则表达式获取值，当存在多个时，只返回第一个
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <returns></returns>
        public static string RegexGet(string content, string regexp, bool IgnoreCase = true)
        {
            // Returns the first match, trimmed, or "" when nothing matches. An invalid pattern or
            // null content is caught and also gives "".
            try
            {
                foreach (Match mc in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    return mc.Value.Trim();
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 使用正则表达式获取分组值，当存在多个时，只返回第一个
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <param name="groupIndex"></param>
        /// <returns></returns>
        public static string RegexGetGroup(string content, string regexp, int groupIndex, bool IgnoreCase = true)
        {
            try
            {
                // The match is not trimmed here, unlike in RegexGet. Group 0 is the whole match,
                // and 1 and up are capture groups. An index past the last group yields "", because
                // the indexer returns an unsuccessful group instead of throwing. A negative index
                // never returns, so the result is "".
                foreach (Match mc in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    if (groupIndex >= 0)
                    {
                        GroupCollection groups = mc.Groups;
                        if (groups != null && groups.Count >= groupIndex)
                        {
                            return groups[groupIndex].Value;
                        }
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 使用正则表达式获取所有分组值，当存在多个时，只返回第一个
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <param name="IgnoreCase"></param>
        /// <returns></returns>
        public static GroupCollection RegexGetGroups(string content, string regexp, bool IgnoreCase = true)
        {
            try
            {
                // Gives the groups of the first match only, or null when there is no match or the
                // pattern is invalid.
                foreach (Match mc in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                {
                    return mc.Groups;
                }
            }
            catch (System.Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// 移除匹配到的内容
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <returns></returns>
        public static string GegexRemove(string content, string regexp)
        {
            try
            {
                // Every match is removed, case-sensitively. Any failure returns "" rather than the
                // original content.
                return Regex.Replace(content, regexp, "");
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// 使用多个正则表达式获取值，必须所有值匹配才返回值，否则返回空
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexps"></param>
        /// <returns></returns>
        public static string RegexGet(string content, string[] regexps, bool IgnoreCase = true)
        {
            try
            {
                // Each pattern runs on the previous pattern's trimmed match, so the result narrows
                // step by step. For example, "id=42;x" with ["id=\\d+", "\\d+"] gives "id=42" and
                // then "42". An empty array returns the content unchanged.
                foreach (string regexp in regexps)
                {
                    bool isFined = false;
                    foreach (Match mc in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
                    {
                        content = mc.Value.Trim();
                        isFined = true;
                        break;
                    }
                    // One pattern without a match cancels the whole chain.
                    if (!isFined)
                    {
                        return "";
                    }
                }
                return content;
            }
            catch (System.Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// 使用正则表达式获取所有值
        /// </summary>
        /// <param name="content"></param>
        /// <param name="regexp"></param>
        /// <param name="IgnoreCase"></param>
        /// <returns></returns>
        public static string[] RegexGetAll(string content, string regexp, bool IgnoreCase = true)
        {
            // Nothing is caught here, so an invalid pattern or null content throws to the caller.
            // Every match is returned, each trimmed.
            List<string> list = new List<string>();
            foreach (Match mc in Regex.Matches(content, regexp, IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None))
            {
                list.Add(mc.Value.Trim());
            }
            return list.ToArray();
        }

        /// <summary>
        /// 加密密码
        /// </summary>
        private const string CONST_ENCRYPT_PASSWORD = "ChangeMe";

        /// <summary>
        /// 获取MD5
        /// </summary>
        /// <param name="strSource"></param>
        /// <param name="Code"></param>
        /// <returns></returns>
        public static string MD5(string strSource, short Code = 32)
        {
            // Hashes the UTF-8 bytes and always returns a 32-character lowercase hex digest.
            // Nothing is caught, so a null string throws.
            using (var md5 = System.Security.Cryptography.MD5.Create())
            {
                byte[] data = System.Text.Encoding.UTF8.GetBytes(strSource);
                return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLower();
            }
        }

        /// <summary>
        /// HMAC-SHA1加密方式
        /// </summary>
        /// <param name="Password">密钥 key</param>
        /// <param name="ClearString">明文</param>
        /// <returns></returns>
        public static string SHA1(string Password, string ClearString)
        {
            // HMAC-SHA1 keyed with the UTF-8 bytes of Password over the UTF-8 text. The 20-byte
            // digest comes back as 28 Base64 characters.
            System.Security.Cryptography.HMACSHA1 myHMACSHA1 = new System.Security.Cryptography.HMACSHA1();//HMACSHA1加密 
            myHMACSHA1.Key = Encoding.UTF8.GetBytes(Password);
            byte[] dataBuffer = Encoding.UTF8.GetBytes(ClearString);
            byte[] hashBytes = myHMACSHA1.ComputeHash(dataBuffer);//HMACSHA1加密
            StringBuilder signBuffer = new StringBuilder();
            foreach (byte item in hashBytes)
            {
                signBuffer.Append(item + " ");
            }
            return Convert.ToBase64String(hashBytes);
        }

        /// <summary>
        /// 获取密钥
        /// </summary>
        /// <param name="Password"></param>
        /// <returns></returns>
        private static string GetDesKey(string Password)
        {
            //获取长度为8的密码
            string[] Keys = RegexGetAll(Password, "[a-zA-Z]");
            // Only ASCII letters count; digits and symbols are dropped, so "a1" and "a2" give the
            // same key. A password with no letters, including "", uses the constant fallback
            // instead.
            if (Keys.Length == 0)
            {
                Password = CONST_ENCRYPT_PASSWORD;
                Keys = RegexGetAll(Password, "[a-zA-Z]");
            }
            string PasswordKey = string.Empty;
            // Cycles the letters until there are eight, and the inner break stops at exactly
            // eight. For example, "ab12c" gives "abcabcab", and "abcdefghij" gives "abcdefgh". The
            // result is eight ASCII bytes, the DES key and IV size. An eight-letter input maps to
            // itself, so applying the method twice does not change the key.
            do
            {
                foreach (string key in Keys)
                {
                    PasswordKey += key;
                    if (PasswordKey.Length == 8)
                    {
                        break;
                    }
                }
            } while (PasswordKey.Length < 8);
            return PasswordKey;
        }

        #region DES加密 (Base64)
        /// <summary>
        /// DES加密 (采用base64转化编码方式) （暂未能使用 因为base64编码中存在 +/= 不能作为url的一部分进行传递）
        /// </summary>
        /// <param name="ClearString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESEncodeEncodeWithBase64(string ClearString, string Password = "")
        {
            // Encrypts in CBC mode with the derived eight letters as both key and IV. The
            // provider's default PKCS7 padding applies, and the output is Base64. On any failure
            // the plain text itself comes back, so callers cannot tell encrypted output from a
            // failed call.
            try
            {
                Password = GetDesKey(Password);
                System.Text.StringBuilder ret = new System.Text.StringBuilder();
                using (System.Security.Cryptography.DESCryptoServiceProvider des = new System.Security.Cryptography.DESCryptoServiceProvider())
                {
                    byte[] key = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                    byte[] iv = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                    byte[] data = System.Text.Encoding.UTF8.GetBytes(ClearString);
                    des.Mode = System.Security.Cryptography.CipherMode.CBC;
                    des.Key = key; des.IV = iv;
                    string value = "";
                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (CryptoStream cs = new CryptoStream(ms, des.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write))
                        {
                            cs.Write(data, 0, data.Length);
                            // FlushFinalBlock writes the padded last block. Reading ms before this
                            // call would miss the final 8 bytes.
                            cs.FlushFinalBlock();
                            value = Convert.ToBase64String(ms.ToArray());
                        }
                    }
                    return value;
                }
            }
            catch (System.Exception)
            {
                //DES加密失败 返回原内容
            }
            return ClearString;
        }

        /// <summary>
        /// DES解密 (采用base64转化编码方式) （暂未能使用 因为base64编码中存在 +/= 不能作为url的一部分进行传递）
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESDecodeWithBase64(string EncryptString, string Password = "")
        {
            // Invalid Base64 input, or a key that breaks the padding check, throws. The catch then
            // returns the input unchanged.
            try
            {
                Password = GetDesKey(Password);
                byte[] inputByteArray = System.Convert.FromBase64String(EncryptString);
                using (System.Security.Cryptography.DESCryptoServiceProvider des = new System.Security.Cryptography.DESCryptoServiceProvider())
                {
                    des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                    des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                    System.IO.MemoryStream ms = new System.IO.MemoryStream();
                    using (System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write))
                    {
                        cs.Write(inputByteArray, 0, inputByteArray.Length);
                        cs.FlushFinalBlock();
                        // Closing the CryptoStream also closes ms. MemoryStream.ToArray still
                        // works on a closed stream, so the next line can read it.
                        cs.Close();
                    }
                    string str = System.Text.Encoding.UTF8.GetString(ms.ToArray());
                    ms.Close();
                    return str;
                }
            }
            catch (System.Exception)
            {

            }
            return EncryptString;
        }
        #endregion

        /// <summary>
        /// DES加密 2015年3月17日周六 找回密码使用到
        /// 不使用base64转码在FromBase64String可能会出现异常 所以采用base16 网络检索得到
        /// </summary>
        /// <param name="ClearString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESEncode(string ClearString, string Password = "")
        {
            // Uses the same cipher setup as the Base64 variant (CBC, PKCS7, key equal to IV) but
            // writes uppercase hex, which needs no URL escaping. Output is 16 hex characters per
            // 8-byte block. For example, "abc" gives 16 characters, and 8 bytes of text give 32,
            // because a full padding block is added.
            try
            {
                Password = GetDesKey(Password);
                System.Security.Cryptography.DESCryptoServiceProvider des = new System.Security.Cryptography.DESCryptoServiceProvider();
                byte[] inputByteArray = System.Text.ASCIIEncoding.UTF8.GetBytes(ClearString);
                des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                System.IO.MemoryStream ms = new System.IO.MemoryStream();
                System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, des.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write);
                cs.Write(inputByteArray, 0, inputByteArray.Length);
                cs.FlushFinalBlock();
                StringBuilder ret = new StringBuilder();
                foreach (byte b in ms.ToArray())
                {
                    // X2 gives two uppercase hex digits per byte, with a leading zero where
                    // needed.
                    ret.AppendFormat("{0:X2}", b);//用base16对加密后的字符加密



                }
                ret.ToString();
                //DES加密成功 返回加密内容
                return ret.ToString();
            }
            catch (System.Exception)
            {
                //DES加密失败 返回原内容
                return ClearString;
            }
        }

        /// <summary>
        /// DES解密  2015年3月17日周六 找回密码使用到
        /// 不使用base64转码在FromBase64String可能会出现异常 所以采用base16 网络检索得到
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <param name="Password"></param>
        /// <returns></returns>
        public static string DESDecode(string EncryptString, string Password = "")
        {
            try
            {
                // Trimming happens before the catch can return EncryptString, so a failed decrypt
                // hands back the trimmed text. A null input throws here and the catch returns
                // null.
                EncryptString = EncryptString.Trim();
                if (string.IsNullOrEmpty(EncryptString))
                {
                    return string.Empty;
                }
                Password = GetDesKey(Password);
                System.Security.Cryptography.DESCryptoServiceProvider des = new System.Security.Cryptography.DESCryptoServiceProvider();
                //转换16进制  
                byte[] inputByteArray = new byte[(int)(EncryptString.Length / 2)];
                // Reads pairs of hex digits. An odd trailing character is ignored, because the
                // length is halved with integer division. A non-hex pair throws FormatException,
                // and the input comes back unchanged.
                for (int i = 0; i <= (int)(EncryptString.Length / 2 - 1); i++)
                {
                    // Base 16 parsing accepts both uppercase and lowercase digits, so input from
                    // DESEncode parses either way.
                    int j = Convert.ToInt32(EncryptString.Substring(i * 2, 2), 16);
                    inputByteArray[i] = (byte)j;
                }
                des.Key = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                des.IV = System.Text.ASCIIEncoding.ASCII.GetBytes(Password);
                System.IO.MemoryStream ms = new System.IO.MemoryStream();
                System.Security.Cryptography.CryptoStream cs = new System.Security.Cryptography.CryptoStream(ms, des.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write);
                cs.Write(inputByteArray, 0, inputByteArray.Length);
                // Padding is checked and stripped here. A wrong key or damaged data that breaks
                // the padding throws, and the input is returned.
                cs.FlushFinalBlock();
                StringBuilder ret = new StringBuilder();
                return System.Text.Encoding.UTF8.GetString(ms.ToArray());
            }
            catch (System.Exception)
            {
                //DES解密失败 返回原内容
                return EncryptString;
            }
        }

        /// <summary>
        /// 加密
        /// </summary>
        /// <param name="ClearString"></param>
        /// <returns></returns>
        public static string EncryptString(string ClearString, string Password = "")
        {
            try
            {
                // Null or empty input is returned as is, without encryption.
                if (string.IsNullOrEmpty(ClearString))
                {
                    return ClearString;
                }
                // The key is derived here and again inside DESEncode. Both give the same result,
                // because eight letters map to themselves.
                Password = GetDesKey(Password);
                return DESEncode(ClearString, Password);
            }
            catch (System.Exception)
            {
            }
            return ClearString;
        }

        /// <summary>
        /// 解密
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <returns></returns>
        public static string DecryptString(string EncryptString, string Password = "")
        {
            try
            {
                // Null or empty input skips decryption and comes back unchanged.
                if (!string.IsNullOrEmpty(EncryptString))
                {
                    // The same double derivation as EncryptString, so both sides use the same key
                    // for a given Password.
                    Password = GetDesKey(Password);
                    return DESDecode(EncryptString, Password);
                }
            }
            catch (System.Exception)
            {
            }
            return EncryptString;
        }

        /// <summary>
        /// 使用Zenvitor Phone Manager5.2.4.3的密码解密算法
        /// </summary>
        /// <param name="EncryptString"></param>
        /// <returns></returns>
        internal static string DecryptByDESForPhoneManager(string EncryptString)
        {
            // Decrypts Base64 DES text with a fixed built-in key and IV rather than one derived by
            // GetDesKey. Every failure path gives "" rather than the input, unlike DecryptString.
            try
            {
                if (string.IsNullOrEmpty(EncryptString))
                {
                    return EncryptString;
                }
                byte[] key = new byte[8] { 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88 };
                byte[] iv = new byte[8] { 0x12, 0x23, 0x34, 0x45, 0x56, 0x67, 0x78, 0x89 };
                byte[] byKey = null;
                try
                {
                    // Text that is not valid Base64 returns "" at once.
                    byKey = Convert.FromBase64String(EncryptString);
                }
                catch
                {
                    return string.Empty;
                }

                DESCryptoServiceProvider desproper1 = new DESCryptoServiceProvider();

                // Decrypts while reading through a CryptoStream. The reader decodes as UTF-8
                // unless a byte-order mark says otherwise, and disposing it also closes the
                // CryptoStream and the memory stream under it.
                using (var sr = new StreamReader(new CryptoStream(new MemoryStream(byKey), desproper1.CreateDecryptor(key, iv), CryptoStreamMode.Read)))
                {
                    return sr.ReadToEnd();
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 写入注册表
        /// </summary>
        /// <param name="AppName">程序名称</param>
        /// <param name="Key">Key</param>
        /// <param name="Value">值</param>
        public static void WriteRegistry(string AppName, string Key, string Value)
        {
            // Stores the value as a string under the current user's Software branch, in a subkey
            // named after AppName. The key is opened writable and created when missing. A null
            // Value throws on ToString, and like every other failure it is swallowed.
            try
            {
                string KeyPath = @"Software\Zenvitor\" + AppName;
                RegistryKey MainRK = Registry.CurrentUser.OpenSubKey(KeyPath, true);
                if (MainRK == null)
                {
                    MainRK = Registry.CurrentUser.CreateSubKey(KeyPath);
                }
                MainRK.SetValue(Key, Value.ToString(), RegistryValueKind.String);
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// 获取注册表的值
        /// </summary>
        /// <param name="AppName">程序名称</param>
        /// <param name="Key">Key</param>
        /// <param name="DefaultValue">默认值</param>
        /// <returns></returns>
        public static string GetRegistry(string AppName, string Key, string DefaultValue = "")
        {
            try
            {
                string KeyPath = @"Software\Zenvitor\" + AppName;
                // Opens read-only, but a missing key is created here. Even a read therefore leaves
                // an empty key behind.
                RegistryKey MainRK = Registry.CurrentUser.OpenSubKey(KeyPath);
                if (MainRK == null)
                {
                    MainRK = Registry.CurrentUser.CreateSubKey(KeyPath, RegistryKeyPermissionCheck.ReadWriteSubTree);
                }
                object _Value = MainRK.GetValue(Key);
                if (_Value != null)
                {
                    // Values of other kinds come back as their ToString. For example, a DWORD 1
                    // gives "1".
                    return _Value.ToString();
                }
                else
                {
                    return DefaultValue;
                }
            }
            catch (System.Exception)
            {
            }
            return DefaultValue;
        }

        /// <summary>
        /// 获取指定的注册表的值
        /// </summary>
        /// <param name="registryKey"></param>
        /// <param name="keyName"></param>
        /// <returns></returns>
        public static string GetRegistryValue(RegistryKey registryKey, string keyName)
        {
            try
            {
                // A null key or an empty name gives "", so the key's unnamed default value cannot
                // be read through this method.
                if (registryKey != null && !string.IsNullOrEmpty(keyName))
                {
                    object value = registryKey.GetValue(keyName);
                    if (value != null)
                    {
                        return value.ToString();
                    }
                }
            }
            catch (System.Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// 设置指定的注册表的值
        /// </summary>
        /// <param name="registryKey"></param>
        /// <param name="keyName"></param>
        /// <returns></returns>
        public static void SetRegistryValue(RegistryKey registryKey, string keyName, object value)
        {
            try
            {
                if (registryKey != null && !string.IsNullOrEmpty(keyName))
                {
                    // SetValue picks the registry type from the .NET type: int becomes DWORD,
                    // string becomes SZ, string[] becomes MULTI_SZ and byte[] becomes BINARY. The
                    // key must be opened writable. A read-only key or a null value throws, and
                    // that is swallowed.
                    registryKey.SetValue(keyName, value);
                }
            }
            catch (System.Exception)
            {
            }
        }

        /// <summary>
        /// 根据ID获取进程对象
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public static Process GetProcessByID(int id)
        {
            System.Diagnostics.Process _Process = null;
            // Any int passes Information.IsNumeric, so the lookup is always attempted.
            if (Information.IsNumeric(id))
            {
                try
                {
                    // GetProcessById throws when no running process has this id. The error is
                    // passed to LogHelper.Error with this type's full name, and null is returned.
                    return System.Diagnostics.Process.GetProcessById(id);
                }
                catch (Exception e)
                {
                    LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, e.ToString());
                }
            }

            return _Process;
        }

        /// <summary>
        /// 获取文件版本号
        /// </summary>
        /// <param name="Filename"></param>
        /// <returns></returns>
        public static string GetFileVersion(string Filename)
        {
            // Stays "0.0.0" for an empty path, a missing file or an error.
            string FileVersion = "0.0.0";
            try
            {
                if (!string.IsNullOrEmpty(Filename) && File.Exists(Filename))
                {
                    System.Diagnostics.FileVersionInfo vi = System.Diagnostics.FileVersionInfo.GetVersionInfo(Filename);
                    if (vi != null)
                    {
                        FileVersion = string.Format("{0}.{1}.{2}", vi.FileMajorPart, vi.FileMinorPart, vi.FileBuildPart);
                        if (vi.FilePrivatePart > 0)
                        {
                            FileVersion = string.Format("{0}.{1}.{2}.{3}", vi.FileMajorPart, vi.FileMinorPart, vi.FileBuildPart, vi.FilePrivatePart);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                LogHelper.Error(MethodBase.GetCurrentMethod().DeclaringType.FullName, e.ToString());
            }
            return FileVersion;
        }

        /// <summary>
        /// 修复HOSTS中的官网地址
        /// </summary>
        public static void FixHostsEntryForSupportDomain()
        {
            try
            {
                // Builds the hosts path from the system folder (System32 on typical installs) plus
                // drivers\etc\hosts.
                string hostsFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.System), @"drivers\etc\hosts");
                if (System.IO.File.Exists(hostsFile))
                {
                    string[] haystack = System.IO.File.ReadAllLines(hostsFile);
                    StringBuilder fixedHosts = new StringBuilder();
                    bool tofix = false;
                    foreach (string hays in haystack)
                    {
                        // Drops each line that is not a comment and contains either support host
                        // name as a case-sensitive substring. Lines that start with '#' after
                        // trimming are kept even when they mention the host.
                        if (!hays.Trim().StartsWith("#") && (hays.Contains("support.zenvitor.com") || hays.Contains("support.zenvitor.cn")))
                        {
                            LogHelper.Warning(MethodBase.GetCurrentMethod().DeclaringType.FullName, string.Format("Found entry: {0}", hays));
                            tofix = true;
                            continue;
                        }
                        // AppendLine writes Environment.NewLine after every kept line, so original
                        // line endings are normalized and a final newline is added.
                        fixedHosts.AppendLine(hays);
                    }
                    if (tofix)
                    {
                        // The file is rewritten only when a line was dropped. WriteFile writes
                        // UTF-8 without a BOM and returns false when the write is denied, for
                        // example without administrator rights.
                        if (WriteFile(hostsFile, fixedHosts.ToString()))
                        {
                            LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, string.Format("Fix success", hostsFile));
                        }
                        else
                        {
                            LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, string.Format("Fix failed", hostsFile));
                        }
                    }
                }
            }
            catch (Exception e)
            {
                LogHelper.Info(MethodBase.GetCurrentMethod().DeclaringType.FullName, e.ToString());
            }
        }

        /// <summary>
        /// 获取时间戳
        /// </summary>
        /// <returns></returns>
        public static long GetTimestamp()
        {
            // Counts whole seconds from the Unix epoch on the local clock, because DateTime.Now is
            // local and the epoch has no time zone. In a UTC+8 zone the value is 28800 higher than
            // a UTC-based count for the same moment.
            DateTime dt = new System.DateTime(1970, 1, 1);
            return (long)(DateTime.Now - dt).TotalSeconds;
        }

        /// <summary>
        /// 获取时间戳
        /// </summary>
        /// <param name="Datetime"></param>
        /// <param name="Utc">是否使用Utc的形式</param>
        /// <returns></returns>
        public static long GetTimestamp(DateTime Datetime, bool Utc = false)
        {
            // With Utc set, the input is converted first: Local or Unspecified values are treated
            // as local time, and Utc values stay as they are. The cast truncates the fractional
            // seconds toward zero.
            DateTime dt = new System.DateTime(1970, 1, 1);
            if (Utc)
            {
                Datetime = Datetime.ToUniversalTime();
            }
            return (long)(Datetime - dt).TotalSeconds;
        }

        /// <summary>
        /// 验证邮箱
        /// </summary>
        /// <param name="Value"></param>
        /// <param name="MaxLength"></param>
        /// <returns></returns>
        public static bool IsValidEmail(string Value, int MaxLength = 255)
        {
            Value = Value == null ? null : Value.Trim();
            if (Value == null || Value.Length == 0)
            {
                return false;
            }
            if (Value.Length > MaxLength)
            {
                return false;
            }

            // check for illegal chars
            // (including whitespace)
            if (!Regex.IsMatch(Value, @"^[-A-Za-z0-9_@.]+$"))
            {
                return false;
            }

            // must contain a local part and a domain,
            // separated by an @ symbol:
            int atPos = Value.IndexOf('@');
            if (atPos <= 0 | atPos >= Value.Length - 3)
            {
                return false;
            }

            // check for multiple @ symbols:
            if (Value.IndexOf('@', atPos + 1) >= 0)
            {
                return false;
            }
            int periodPos = Value.LastIndexOf('.');
            // The last '.' must come at least two places after '@' and must not be the final
            // character. "a@.bc" fails, and so does "a.b@cde", because its only dot comes before
            // the '@'.
            if (periodPos < 0 | periodPos <= atPos + 1 | periodPos == Value.Length - 1)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// 电话号码验证
        /// </summary>
        /// <param name="Value"></param>
        /// <param name="MaxLength"></param>
        /// <param name="MinLength"></param>
        /// <returns></returns>
        public static bool IsValidPhoneNumber(string Value, int MaxLength = 18, int MinLength = 6)
        {
            // Trimmed first, then checked with IsNumeric, so an optional sign and one decimal
            // point pass while spaces and dashes fail. The length limits count the sign and the
            // dot. For example, "+123456789" has 10 characters and passes.
            Value = Value == null ? null : Value.Trim();
            if (string.IsNullOrEmpty(Value))
            {
                return false;
            }
            if (!IsNumeric(Value))
            {
                return false;
            }
            if (Value.Length > MaxLength || Value.Length < MinLength)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// UTF-8 Base64 helpers. Decode accepts a string only if encoding its result gives the same
        /// text back.
        /// </summary>
        public class Base64
        {
            /// <summary>
            /// base64加密
            /// </summary>
            /// <param name="content"></param>
            /// <returns></returns>
            public static string Encode(string content)
            {
                // The input is trimmed before encoding, and whitespace-only or null input gives
                // "". For example, " hi " encodes as "aGk=".
                content = content == null ? null : content.Trim();
                if (!string.IsNullOrEmpty(content))
                {
                    return Strings.Trim((Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(content))));
                }
                return string.Empty;
            }

            /// <summary>
            /// base64解码
            /// </summary>
            /// <param name="content"></param>
            /// <param name="returnOriginalValue"></param>
            /// <returns></returns>
            public static string Decode(string content, bool returnOriginalValue = false)
            {
                // Null or empty input gives "", whatever returnOriginalValue says.
                if (!string.IsNullOrEmpty(content))
                {
                    string str = content;
                    try
                    {
                        // Spaces are removed, so Base64 split by spaces still decodes.
                        content = content.Replace(" ", "").Trim();
                        //大于2个不足4.且不能被4整除 返回原字符串
                        //4个字符为一个单位  具体解析参考
                        //http://www.tuicool.com/articles/IFzEVr
                        // RFC 2045 - http://www.faqs.org/rfcs/rfc2045.html
                        if (content.Length % 4 == 0)
                        {
                            // The cleaned length must be a multiple of 4. Any other length skips
                            // straight to the fallback.
                            byte[] bytes = Convert.FromBase64String(content);
                            string decodedString = System.Text.Encoding.UTF8.GetString(bytes);
                            // The round trip rejects text that only looks like Base64. For
                            // example, "abcd" decodes to bytes that are not valid UTF-8, gets
                            // replacement characters, and re-encodes differently. Decoded text
                            // with edge whitespace is also rejected, because Encode trims it:
                            // "IGhpIA==" (" hi ") re-encodes as "aGk=".
                            if (Encode(decodedString) == content)
                            {
                                return decodedString;
                            }
                        }
                    }
                    catch (System.Exception)
                    {
                    }
                    // On rejection the caller gets either the original untrimmed input or "",
                    // depending on the flag.
                    if (returnOriginalValue)
                    {
                        return str;
                    }
                }
                return string.Empty;
            }
        }
    }
}
