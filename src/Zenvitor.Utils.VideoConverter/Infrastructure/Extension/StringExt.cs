/*
 * String helpers: script evaluation through a lazily compiled JScript class, removal of invalid
 * path and file name characters, width-fitted ellipsis text, command-line splitting, launching a
 * URL in the registered browser, splitting camel-case words and converting between full-width and
 * half-width characters. Regexes and the evaluator are built on first use and then shared. OpenUrl
 * uses CommandLineToArgs, which rests on Split and TrimMatchingQuotes, to take the browser path
 * and its arguments out of a registry command.
 */
using System;
using System.CodeDom;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Extension {
    internal static class StringExt {
        /// <summary>
        /// Start and End are separate bits and Middle is their union, so a Middle value also passes
        /// the Start and End tests in GetEllipsisText; Path and Word combine with any of them.
        /// </summary>
        [Flags]
        public enum EllipsisFormat {
            None = 0,
            End = 1,
            Start = 2,
            Middle = 3,
            Path = 4,
            Word = 8
        }

        #region Fileds

        public const string EllipsisChars = "...";

        #endregion

        #region C# 动态运行JavaScript代码
        /// <summary>
        /// Compiled once, on first use, into an in-memory assembly; Eval then calls the Eval method
        /// of the created instance.
        /// </summary>
        private static readonly Lazy<object> Evaluator = new Lazy<object>(() => {
            // Mono has no JScript engine: there is no evaluator, and a statement stands for itself.
            if (!CodeDomProvider.IsDefinedLanguage("JScript"))
                return null;
            using (var scriptCompiler = CodeDomProvider.CreateProvider("JScript")) {
                var parameters = new CompilerParameters {GenerateInMemory = true};
                var results = scriptCompiler.CompileAssemblyFromSource(parameters, "class Evaluator { public function Eval(expr : String) : String { return eval(expr); } }");
                return Activator.CreateInstance(results.CompiledAssembly.GetType("Evaluator"));
            }
        });
        /// <summary>
        /// With an evaluator, a null or whitespace statement returns null and any other is passed
        /// by name to the script's Eval; without one, the statement itself is returned, blank or
        /// not.
        /// </summary>
        public static object Eval(this string statement) {
            return Evaluator.Value != null && !string.IsNullOrEmpty(statement) && !string.IsNullOrEmpty(statement.Trim())
                ? RuntimeExt.InvokeMethod("Eval", Evaluator.Value, statement)
                : Evaluator.Value == null ? statement : null;
        }
        #endregion

        #region Regex
        private static readonly Lazy<Regex> RegexInvalidXmlChars = new Lazy<Regex>(() => new Regex(@"", RegexOptions.Compiled));
        /// <summary>
        /// Builds one character class from the platform's invalid characters, escaped for the
        /// pattern, so each such character is replaced on its own; e.g. on Windows
        /// "a?b".ReplaceInvalidFilenameChars() gives "ab".
        /// </summary>
        private static readonly Lazy<Regex> RegexInvalidPathChars = new Lazy<Regex>(() => new Regex("[" + Regex.Escape(new string(Path.GetInvalidPathChars())) + "]", RegexOptions.Compiled));
        private static readonly Lazy<Regex> RegexInvalidFilenameChars = new Lazy<Regex>(() => new Regex("[" + Regex.Escape(new string(Path.GetInvalidFileNameChars())) + "]", RegexOptions.Compiled));
        public static string ReplaceInvalidXmlChars(this string txt, string replacement = "") {
            return RegexInvalidXmlChars.Value.Replace(txt, replacement);
        }

        public static string ReplaceInvalidPathChars(this string txt, string replacement = "") {
            return RegexInvalidPathChars.Value.Replace(txt, replacement);
        }

        public static string ReplaceInvalidFilenameChars(this string txt, string replacement = "") {
            return RegexInvalidFilenameChars.Value.Replace(txt, replacement);
        }
        #endregion

        #region GetEllipsisText
        /// <summary>
        /// PrevWord takes the partial word, with the non-word characters before it, at the end of a
        /// range; NextWord takes the rest of a word plus the following non-word characters from a
        /// position.
        /// </summary>
        private static readonly Lazy<Regex> PrevWord = new Lazy<Regex>(() => new Regex(@"\W*\w*$", RegexOptions.Compiled));
        private static readonly Lazy<Regex> NextWord = new Lazy<Regex>(() => new Regex(@"\w*\W*", RegexOptions.Compiled));
        /// <summary>
        /// Returns the text unchanged when it is null or empty, when neither the Start nor the End
        /// bit is set, or when it already fits width as measured with the font on a screen
        /// Graphics.
        /// </summary>
        public static string GetEllipsisText(this string text, Font font, float width, EllipsisFormat options) {
            if (string.IsNullOrEmpty(text))
                return text;

            if ((options & (EllipsisFormat.Start | EllipsisFormat.End)) == 0)
                return text;

            using (var mesureGraphics = Graphics.FromHwnd(IntPtr.Zero)) {
                var stringWidth = mesureGraphics.MeasureString(text, font).Width;
                if (stringWidth <= width)
                    return text;

                var rootOfPath = "";
                var partOfTextCanModified = text;
                var fileName = "";

                var isPath = (options & EllipsisFormat.Path) != 0;
                // For a path only the directory part between root and file name is shortened; e.g.
                // C:\a\b\c\f.mp4 gives root C:\, editable part a\b\c and file f.mp4.
                if (isPath) {
                    rootOfPath = Path.GetPathRoot(text);
                    partOfTextCanModified = Path.GetDirectoryName(text)?.Substring(rootOfPath.Length) ?? "";
                    fileName = Path.GetFileName(text);
                }

                // Binary search on the number of characters kept: longestLength is the largest
                // count known to fit and shortestLength the step, halved rounding up each pass
                // until it reaches 1. For 10 editable characters the steps are 5, 3, 2 and 1, and
                // a step is added to longestLength only when its probe fits.
                var longestLength = 0;
                var shortestLength = partOfTextCanModified.Length;
                string truncated = "";
                while (shortestLength > 1) {
                    shortestLength -= shortestLength/2;

                    var length = longestLength + shortestLength;
                    if (length <= partOfTextCanModified.Length) {
                        int start = 0, end = partOfTextCanModified.Length;
                        // length is the count kept: End keeps the first length characters, Start
                        // the last length, Middle ceil(length/2) from the front and
                        // floor(length/2) from the back; e.g. length 5 of 10 with Middle keeps 0-2
                        // and 8-9.
                        if ((options & EllipsisFormat.Middle) == EllipsisFormat.Middle) {
                            end -= length / 2;
                            start = length - length / 2;
                        }
                        else if ((options & EllipsisFormat.Start) != 0) {
                            end -= length;
                        }
                        else {
                            start = length;
                        }

                        // Try to shorten to a nearby word when not exact point

                        if ((options & EllipsisFormat.Word) != 0) {
                            // With Word set, End pulls the cut back before the partial word at
                            // start and Start pushes it past the rest of the word at end; Middle
                            // does both, as it carries both bits.
                            if ((options & EllipsisFormat.End) != 0) {
                                start -= PrevWord.Value.Match(partOfTextCanModified, 0, start).Length;
                            }
                            if ((options & EllipsisFormat.Start) != 0) {
                                end += NextWord.Value.Match(partOfTextCanModified, end).Length;
                            }
                        }

                        // The ellipsis replaces start..end; for a path root and file name are
                        // rejoined around it, and only a candidate that fits is kept in truncated.
                        var newTruncated = partOfTextCanModified.Substring(0, start) + EllipsisChars + partOfTextCanModified.Substring(end);
                        if (isPath)
                            newTruncated = Path.Combine(Path.Combine(rootOfPath, newTruncated), fileName);

                        stringWidth = mesureGraphics.MeasureString(newTruncated, font).Width;
                        if (stringWidth <= width) {
                            longestLength += shortestLength;
                            truncated = newTruncated;
                        }
                    }
                }

                // No probe fit: plain text falls back to the ellipsis alone, and a path with no
                // root or directory gives just the file name. Otherwise root, ellipsis and file
                // name are tried, then ellipsis and file name, which is returned even if still too
                // wide.
                if (longestLength == 0) {
                    if (!isPath)
                        return EllipsisChars;

                    if (rootOfPath.Length == 0 && partOfTextCanModified.Length == 0)
                        return fileName;

                    truncated = Path.Combine(Path.Combine(rootOfPath, EllipsisChars), fileName);
                    stringWidth = mesureGraphics.MeasureString(truncated, font).Width;
                    if (stringWidth > width)
                        truncated = Path.Combine(EllipsisChars, fileName);
                }

                return truncated;
            }
        }
        #endregion

        #region CommandLineToArgs
        /// <summary>
        /// Splits on delimiters outside quotes, trims each piece, strips one enclosing pair of
        /// quotes and drops empty pieces; e.g. "C:\Program Files\app.exe" -u "%1" gives C:\Program
        /// Files\app.exe, -u and %1. The predicate toggles shared inQuotes state, so it needs one
        /// call per character in order.
        /// </summary>
        public static string[] CommandLineToArgs(this string commandLine, char delimiter = ' ', char quote = '\"') {
            var inQuotes = false;
            return commandLine.Split(c => {
                if (c == quote)
                    inQuotes = !inQuotes;
                return !inQuotes && c == delimiter;
            }).Select(arg => arg.Trim().TrimMatchingQuotes(quote)).Where(arg => !string.IsNullOrEmpty(arg)).ToArray();
        }

        /// <summary>
        /// Lazily yields the text between characters matching predicate, dropping those characters;
        /// adjacent matches give empty pieces and the piece after the last match is always yielded,
        /// e.g. "a,,b" split on commas gives a, an empty piece and b. Null or empty input yields
        /// nothing.
        /// </summary>
        public static IEnumerable<string> Split(this string str, Func<char, bool> predicate) {
            if (string.IsNullOrEmpty(str)) yield break;

            var nextPiece = 0;
            for (var c = 0; c < str.Length; c++) {
                if (!predicate(str[c])) continue;

                yield return str.Substring(nextPiece, c - nextPiece);
                nextPiece = c + 1;
            }

            yield return str.Substring(nextPiece);
        }

        /// <summary>
        /// Removes one outer pair only, and only when the text has at least two characters; null
        /// becomes an empty string.
        /// </summary>
        public static string TrimMatchingQuotes(this string str, char quote = '\"') {
            if (string.IsNullOrEmpty(str))
                return string.Empty;
            if (str.Length >= 2 && str[0] == quote && str[str.Length - 1] == quote)
                return str.Substring(1, str.Length - 2);
            return str;
        }
        #endregion

        #region OpenUrl
        public static void OpenUrl(this string url) {
            if (string.IsNullOrEmpty(url))
                return;

            // Outer quotes are stripped, inner ones encoded as %22, and the whole URL quoted so it
            // stays one argument in the browser command.
            url = "\"" + url.TrimMatchingQuotes().Replace("\"", "%22") + "\"";

            string browserPathInRegistry = null;

            // Looks for the browser command in order: the user's http ProgId under UserChoice,
            // then the HTTP class command, then the default value of the user's http association
            // key; a registry error only moves on to the next source.
            try {
                using (var userChoiceKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\http\\UserChoice")) {
                    if (userChoiceKey != null) {
                        using (var browserKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(Convert.ToString(userChoiceKey.GetValue("ProgId")) + "\\shell\\open\\command")) {
                            if (browserKey != null) {
                                browserPathInRegistry = Convert.ToString(browserKey.GetValue(null));
                            }
                        }
                    }
                }
            }
            catch {
                browserPathInRegistry = null;
            }

            if (string.IsNullOrEmpty(browserPathInRegistry)) {
                try {
                    using (var browserKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("HTTP\\shell\\open\\command")) {
                        if (browserKey != null) {
                            browserPathInRegistry = Convert.ToString(browserKey.GetValue(null));
                        }
                    }
                }
                catch {
                    browserPathInRegistry = null;
                }
            }

            if (string.IsNullOrEmpty(browserPathInRegistry)) {
                try {
                    using (var browserKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\Shell\\Associations\\UrlAssociations\\http")) {
                        if (browserKey != null)
                            browserPathInRegistry = Convert.ToString(browserKey.GetValue(null));
                    }
                }
                catch {
                    browserPathInRegistry = null;
                }
            }

            // With no command found, the quoted URL goes to Process.Start for the shell to open.
            if (string.IsNullOrEmpty(browserPathInRegistry)) {
                System.Diagnostics.Process.Start(url);
                return;
            }

            var pathAndArguments = browserPathInRegistry.CommandLineToArgs(' ');
            if (pathAndArguments == null || pathAndArguments.Length == 0) {
                System.Diagnostics.Process.Start(url);
                return;
            }

            // A quoted or bare %1 is replaced by the already quoted URL, otherwise the URL is
            // appended. CommandLineToArgs strips quotes wrapping a whole argument, so a "%1" token
            // arrives here as bare %1.
            var arguments = string.Join(" ", pathAndArguments.Skip(1).ToArray());
            if (arguments.Contains("\"%1\"")) {
                arguments = arguments.Replace("\"%1\"", url);
            }
            else if (arguments.Contains("%1")) {
                arguments = arguments.Replace("%1", url);
            }
            else {
                arguments = arguments + " " + url;
            }

            System.Diagnostics.Process.Start(pathAndArguments[0], arguments);
        }
        #endregion

        #region Contains
        /// <summary>
        /// A null str gives false instead of an exception.
        /// </summary>
        public static bool Contains(this string str, string value, StringComparison comparisonType) {
            return str != null && str.IndexOf(value, comparisonType) >= 0;
        }
        #endregion

        #region SplitWord
        /// <summary>
        /// Text with any character above 127 is returned unchanged. Otherwise a new word starts at
        /// each uppercase letter that follows a non-uppercase one, so runs of capitals stay
        /// together; e.g. ConvertMP4File becomes Convert MP4 File.
        /// </summary>
        public static string SplitWord(this string str) {
            return string.IsNullOrEmpty(str)
                ? string.Empty
                : str.Any(c => c > 127)
                ? str
                : string.Join(" ",
                    str.Aggregate(new string[] { },
                        (strings, c) => !strings.IsNullOrEmpty() && (!char.IsUpper(c) || char.IsUpper(strings.Last().Last()))
                            ? strings.SkipLast(1).EndWith(strings.Last() + c).ToArray()
                            : strings.EndWith(new string(c, 1)).ToArray()));
        }

        #endregion

        #region ToDBC
        /// <summary>
        /// 全角转半角
        /// </summary>
        public static string ToDBC(this string input) {
            // The full-width space 12288 becomes 32, and characters 65281 to 65374 shift down by
            // 65248 into 33 to 126, e.g. Ａ (65313) becomes A (65); all others are kept.
            var array = input.ToCharArray();
            for (var i = 0; i < array.Length; i++) {
                if (array[i] == 12288) // 全角空格
                    array[i] = (char) 32;
                else if (array[i] > 65280 && array[i] < 65375)
                    array[i] = (char) (array[i] - 65248);
            }
            return new string(array);
        }

        /// <summary>
        /// 检测是否为全角字符
        /// </summary>
        public static bool IsCharDBC(this char c) {
            // True only for the range 65281 to 65374; the full-width space 12288 is not counted.
            return (c > 65280 && c < 65375);
        }

        /// <summary>
        /// 半角转全角
        /// </summary>
        public static string ToSBC(this string input) {
            // The reverse shift: space 32 becomes 12288 and each other character below 127 moves
            // up by 65248, e.g. A (65) becomes 65313.
            var array = input.ToCharArray();
            for (var i = 0; i < array.Length; i++) {
                if (array[i] == 32) // 半角空格
                    array[i] = (char) 12288;
                else if (array[i] < 127)
                    array[i] = (char) (array[i] + 65248);
            }
            return new string(array);
        }
        #endregion
    }
}
