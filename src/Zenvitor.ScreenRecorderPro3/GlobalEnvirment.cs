/*
 * Builds the fonts and settings plumbing the rest of the program draws on, and decides when trial,
 * purchase and VIP prompts appear. Two font holders pick a font family from AppSettings.Language:
 * DrawingFonts rebuilds its whole GDI+ set whenever the language changes, while MediaFonts caches
 * one WPF family on first access. Ini wraps the kernel32 profile-string calls with typed getters
 * and setters, and each getter falls back to the caller's default. NotifyPropertyChangedObject is
 * a change-notification base whose events can be suspended, with old and new values reported for
 * chosen properties. RegisterMgr combines build flags, Account state and AppSettings to choose
 * which dialog, if any, to show.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Wrapper;
using log4net;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;
using System.Windows.Forms;

namespace Zenvitor.ScreenRecorderPro3
{
    /// <summary>
    /// Zenvitor System Fonts
    /// </summary>
    static class DrawingFonts
    {
        /// <summary>
        /// Written to only by CreateFont, when a font cannot be built and the fallback family is
        /// used.
        /// </summary>
        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(DrawingFonts));

        /// <summary>
        /// Stays empty until the static constructor's first UpdateFonts call. After that it holds
        /// the family last applied, which lets UpdateFonts skip a rebuild when a new language maps
        /// to the same family.
        /// </summary>
        private static string defaultFontFamily = "";

        public static string DefaultFontFamily 
        {
            get 
            {
                // The caption-font branch is reachable only while defaultFontFamily is still
                // empty.
                return string.IsNullOrEmpty(defaultFontFamily) ? SystemFonts.CaptionFont.FontFamily.Name : defaultFontFamily;
            }
        }

        /// <summary>
        /// UpdateFonts replaces every font property as a set. A caller that kept a Font from before
        /// a language change keeps the old instance. Most names give the pixel height at 96 DPI of
        /// a point size, for example 10.5pt × 96 / 72 = 14 for Font14, and 12.75pt × 96 / 72 = 17
        /// for Font17Bold.
        /// </summary>
        public static Font Font11 { get; private set; }

        public static Font Font12 { get; private set; }

        public static Font Font12Bold { get; private set; }

        public static Font Font12Italic { get; private set; }

        public static Font Font12Underline { get; private set; }

        public static Font Font13 { get; private set; }

        public static Font Font13Bold { get; private set; }

        public static Font Font14 { get; private set; }

        public static Font Font14Italic { get; private set; }

        public static Font Font14Underline { get; private set; }

        public static Font Font14Bold { get; private set; }

        public static Font Font15 { get; private set; }

        public static Font Font15Bold { get; private set; }

        public static Font Font16 { get; private set; }

        public static Font Font16Bold { get; private set; }

        public static Font Font17Bold { get; private set; }

        public static Font Font18 { get; private set; }

        public static Font Font18Bold { get; private set; }

        public static Font Font20 { get; private set; }

        public static Font Font20Bold { get; private set; }

        public static Font Font22Bold { get; private set; }

        public static Font Font24 { get; private set; }

        public static Font Font24Bold { get; private set; }

        public static Font Font30 { get; private set; }

        public static Font Font32 { get; private set; }

        /// <summary>
        /// Unlike the properties above, the FixedFont sizes are built with GraphicsUnit.Pixel, so
        /// the number in the name is the size passed in pixels, not points.
        /// </summary>
        public static Font FixedFont11 { get; private set; }

        public static Font FixedFont12 { get; private set; }

        public static Font FixedFont13 { get; private set; }



        /// <summary>
        /// Builds the first font set, then subscribes for the life of the process so that a later
        /// Language change rebuilds the set.
        /// </summary>
        static DrawingFonts()
        {
            UpdateFonts();
            AppSettings.PropertyChanged += (sender, e) =>
            {
                // Other AppSettings property changes are ignored, because only Language feeds
                // GetFontFamilyName.
                if (e.PropertyName == "Language")
                {
                    UpdateFonts();
                }
            };
        }

        /// <summary>
        /// Runs on the settings change notification as well as from the static constructor. Font
        /// properties are reassigned one at a time, so a reader during a rebuild can see fonts from
        /// both families.
        /// </summary>
        private static void UpdateFonts()
        {
            var familyName = GetFontFamilyName();

            // Switching between the two Chinese languages maps to the same family, so the early
            // return keeps the existing Font objects.
            if (!string.IsNullOrEmpty(defaultFontFamily) && defaultFontFamily == familyName)
            {
                return;
            }
            defaultFontFamily = familyName;

            Font11 = CreateFont(familyName, 8, FontStyle.Regular, GraphicsUnit.Point);
            Font12 = CreateFont(familyName, 9, FontStyle.Regular, GraphicsUnit.Point);
            Font12Bold = CreateFont(familyName, 9, FontStyle.Bold, GraphicsUnit.Point);
            Font12Italic = CreateFont(familyName, 9, FontStyle.Italic, GraphicsUnit.Point);
            Font12Underline = CreateFont(familyName, 9, FontStyle.Underline, GraphicsUnit.Point);
            Font13 = CreateFont(familyName, 10, FontStyle.Regular, GraphicsUnit.Point);
            Font13Bold = CreateFont(familyName, 10, FontStyle.Bold, GraphicsUnit.Point);
            Font14 = CreateFont(familyName, 10.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font14Italic = CreateFont(familyName, 10.5f, FontStyle.Italic, GraphicsUnit.Point);
            Font14Underline = CreateFont(familyName, 10.5f, FontStyle.Underline, GraphicsUnit.Point);
            Font14Bold = CreateFont(familyName, 10.5f, FontStyle.Bold, GraphicsUnit.Point);
            Font15 = CreateFont(familyName, 11.25f, FontStyle.Regular, GraphicsUnit.Point);
            Font15Bold = CreateFont(familyName, 11.25f, FontStyle.Bold, GraphicsUnit.Point);
            Font16 = CreateFont(familyName, 12, FontStyle.Regular, GraphicsUnit.Point);
            Font16Bold = CreateFont(familyName, 12, FontStyle.Bold, GraphicsUnit.Point);
            Font17Bold = CreateFont(familyName, 12.75f, FontStyle.Bold, GraphicsUnit.Point);
            Font18 = CreateFont(familyName, 13.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font18Bold = CreateFont(familyName, 13.5f, FontStyle.Bold, GraphicsUnit.Point);
            Font20 = CreateFont(familyName, 15, FontStyle.Regular, GraphicsUnit.Point);
            Font20Bold = CreateFont(familyName, 15, FontStyle.Bold, GraphicsUnit.Point);
            Font22Bold = CreateFont(familyName, 16, FontStyle.Bold, GraphicsUnit.Point);
            Font24 = CreateFont(familyName, 18, FontStyle.Regular, GraphicsUnit.Point);
            Font24Bold = CreateFont(familyName, 18, FontStyle.Bold, GraphicsUnit.Point);
            Font30 = CreateFont(familyName, 22.5f, FontStyle.Regular, GraphicsUnit.Point);
            Font32 = CreateFont(familyName, 24, FontStyle.Regular, GraphicsUnit.Point);

            FixedFont11 = CreateFont(familyName, 11, FontStyle.Regular, GraphicsUnit.Pixel);
            FixedFont12 = CreateFont(familyName, 12, FontStyle.Regular, GraphicsUnit.Pixel);
            FixedFont13 = CreateFont(familyName, 13, FontStyle.Regular, GraphicsUnit.Pixel);
        }

        /// <summary>
        /// Never returns null. When the named family cannot be constructed, it logs the request and
        /// the exception message, then builds the same size, style and unit on the system caption
        /// font family.
        /// </summary>
        private static Font CreateFont(string familyName, float size, FontStyle style, GraphicsUnit unit)
        {
            try
            {
                return new Font(familyName, size, style, unit);
            }
            catch (Exception ex)
            {
                log.WarnFormat("Failed to create font, {0}, {1}, {2}, {3}, {4}.", familyName, size, style.ToString(), unit.ToString(), ex.Message);
            }
            return new Font(SystemFonts.CaptionFont.FontFamily, size, style, unit);
        }

        public static string GetFontFamilyName()
        {
            // Both Chinese variants share one family, Japanese has its own, and every other value,
            // including an unrecognised language, gets the default family.
            switch (AppSettings.Language)
            {
                case "ChineseSimplified":
                case "ChineseTraditional":
                    return "Microsoft Yahei";
                case "Japanese":
                    return "Meiryo";
                default:
                    return "Arial";
            }
        }
    }

    /// <summary>
    /// Zenvitor Media System Fonts
    /// </summary>
    static class MediaFonts
    {
        /// <summary>
        /// Null until first read. It is then kept for the rest of the process, because nothing here
        /// resets it on a language change.
        /// </summary>
        private static System.Windows.Media.FontFamily fontFamilyDefault;

        public static System.Windows.Media.FontFamily FontFamilyDefault
        {
            get { 
                // The ??= style assignment means CreateFontFamily runs once. Any later read
                // returns the cached family even if AppSettings.Language has changed since.
                return fontFamilyDefault ?? (fontFamilyDefault = CreateFontFamily(GetFontFamilyName())); 
            }
        }

        /// <summary>
        /// An empty or null name, or any exception from the FontFamily constructor, yields the WPF
        /// caption font family. Errors are swallowed without logging, unlike
        /// DrawingFonts.CreateFont.
        /// </summary>
        private static System.Windows.Media.FontFamily CreateFontFamily(string fontFamilyName)
        {
            try
            {
                if (!string.IsNullOrEmpty(fontFamilyName))
                {
                    return new System.Windows.Media.FontFamily(fontFamilyName);
                }
            }
            catch { }

            return System.Windows.SystemFonts.CaptionFontFamily;
        }

        /// <summary>
        /// Holds the same language-to-family mapping as DrawingFonts.GetFontFamilyName. Changing
        /// one without the other makes WinForms and WPF text use different families.
        /// </summary>
        private static string GetFontFamilyName()
        {
            switch (AppSettings.Language)
            {
                case "ChineseSimplified":
                case "ChineseTraditional":
                    return "Microsoft Yahei";
                case "Japanese":
                    return "Meiryo";
                default:
                    return "Arial";
            }
        }
    }

    #region both
    /// <summary>
    /// Pairs a GDI+ font with a WPF colour, so one object carries both the typeface and the colour
    /// for watermark text.
    /// </summary>
    class WaterMarkFonts
    {
        public Font ChosenFont { get; set; }

        public System.Windows.Media.Color TextColor { get; set; }
    }
    #endregion

    #region INI file
    /// <summary>
    /// Reads and writes one INI file, fixed at construction, through the kernel32 profile APIs. The
    /// Unicode string entry points serve the typed Get and Write methods, and the byte-array entry
    /// points serve ReadString and WriteString with a chosen encoding.
    /// </summary>
    class Ini
    {
        class InnerIni
        {
            /// <summary>
            /// 获取INI文件中指定的Value值
            /// </summary>
            /// <param name="Section">字段(INI文件中的用"[]"表示的字符)
            ///     例如：INI文件中有这样的语句：[COLORS]
            ///     "COLORS"就是Section参数
            /// </param>
            /// <param name="Key">键<para />
            ///     例如：INI文件中有这样的语句：BACKGROUNDCOLOR=24
            ///     "BACKGROUNDCOLOR"就是Key参数</param>
            /// <param name="Value">值</param>
            /// <param name="FileName">INI文件名</param>
            /// <returns>返回Value(值)</returns>
            public static string GetINI(string Section, string Key, string Value, string FileName)
            {
                // A missing file returns an empty string rather than the supplied Value. The typed
                // Get overloads then turn that empty string into their own default.
                if (File.Exists(FileName) == true)
                {
                    try
                    {
                        StringBuilder buffer = null;
                        int length = 0;
                        // Size doubles before the first call, so the first buffer holds 2048
                        // characters. The API returns capacity − 1 when it truncates, so the loop
                        // grows until the result fits. A 3000-character value returns 2047 at
                        // 2048, then 3000 at 4096, and the loop stops.
                        int size = 1024;
                        do
                        {
                            size = size * 2;
                            buffer = new StringBuilder(size);
                            length = Ini.GetPrivateProfileString(Section, Key, Value, buffer, buffer.Capacity, FileName);
                        }
                        while (length >= buffer.Capacity - 1);

                        return buffer.ToString();
                    }
                    catch 
                    { }
                }
                return "";
            }

            /// <summary>
            /// 写INI文件，若Section、Ident不存在，则自动创建
            /// </summary>
            public static long WriteINI(string Section, string Key, string Value, string FileName)
            {
                try
                {
                    // The API result is nonzero on success and 0 on failure, and is widened to
                    // long. An exception maps to −1. Every Write method below discards this
                    // result.
                    return Convert.ToInt64(Ini.WritePrivateProfileString(Section, Key, Value, FileName));
                }
                catch 
                {
                    return -1;
                }
            }
        }

        public string IniFilePath
        {
            get;
            private set;
        }

        /// <summary>
        /// Unicode entry points used only through InnerIni. They are private overloads of the
        /// public byte-array declarations below, with the same entry point names.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("kernel32", EntryPoint = "GetPrivateProfileString", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
        private static extern int GetPrivateProfileString(string lpApplicationName, string lpKeyName, string lpDefault, System.Text.StringBuilder lpReturnedString, int nSize, string lpFileName);

        [System.Runtime.InteropServices.DllImport("kernel32", EntryPoint = "WritePrivateProfileString", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
        private static extern int WritePrivateProfileString(string lpApplicationName, string lpKeyName, string lpString, string lpFileName);

        /// <summary>
        /// No CharSet is given, so these take raw bytes. ReadString and WriteString encode those
        /// bytes themselves with the encoding name they are given.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("kernel32", EntryPoint = "WritePrivateProfileString")]
        public static extern bool WritePrivateProfileString(byte[] section, byte[] key, byte[] val, string filePath);

        [System.Runtime.InteropServices.DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        public static extern int GetPrivateProfileString(byte[] section, byte[] key, byte[] def, byte[] retVal, int size, string filePath);

        public Ini(string iniFilePath) {
            IniFilePath = iniFilePath;
        }

        /// <summary>
        /// The default is passed to the API and also checked after trimming. A value that is blank
        /// or only whitespace therefore yields defaultValue, not an empty string.
        /// </summary>
        public string Get(string section, string keyName, string defaultValue = "")
        {
            var val = InnerIni.GetINI(section, keyName, defaultValue, IniFilePath).Trim();
            if (!string.IsNullOrEmpty(val)) return val;
            else return defaultValue;
        }

        public int Get(string section, string keyName, int defaultValue)
        {
            int val = 0;
            // int.TryParse accepts surrounding whitespace, so no Trim is needed. Text that is not
            // a number, or is out of Int32 range, returns defaultValue.
            if (int.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out val)) return val;
            else return defaultValue;
        }

        public float Get(string section, string keyName, float defaultValue)
        {
            float val = 0;
            // Both this parse and the float Write use the current culture. A value written under a
            // culture with comma decimals and read under one with dot decimals can parse
            // differently or fall back to the default.
            if (float.TryParse(InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath), out val)) return val;
            else return defaultValue;
        }

        public bool Get(string section, string keyName, bool defaultValue)
        {
            // The comparison ignores case, so "True" from bool.ToString reads back as true. Any
            // other non-empty text, for example "yes" or "1", reads as false, not as the default.
            var val = InnerIni.GetINI(section, keyName, defaultValue.ToString(), IniFilePath).ToLower().Trim();
            if (!string.IsNullOrEmpty(val)) return val == "true";
            else return defaultValue;
        }

        public System.Drawing.Color Get(string section, string keyName, System.Drawing.Color defaultValue)
        {
            // Colours are stored as the signed ARGB integer written by the Color Write. Opaque red
            // is saved as −65536, and FromArgb(−65536) restores it. Non-numeric text returns
            // defaultValue.
            var val = InnerIni.GetINI(section, keyName, "", IniFilePath).Trim();
            if (string.IsNullOrEmpty(val)) return defaultValue;
            else
            {
                int argb = 0;
                if (int.TryParse(val, out argb))
                    return System.Drawing.Color.FromArgb(argb);
                else return defaultValue;
            }
        }

        /// <summary>
        /// The typed Get for a bool, int, float, Color or string default.
        /// </summary>
        public T Get<T>(string section, string keyName, T defaultValue)
        {
            object value;
            // The default's runtime type picks the overload. A string default, or a null one,
            // falls to the string branch through the as-cast.
            switch (defaultValue)
            {
                case bool b: value = Get(section, keyName, b); break;
                case int i: value = Get(section, keyName, i); break;
                case float f: value = Get(section, keyName, f); break;
                case System.Drawing.Color c: value = Get(section, keyName, c); break;
                default: value = Get(section, keyName, defaultValue as string); break;
            }
            // Unboxes or casts the overload's result back to T. For the four value cases this
            // round-trips, because each overload returns the same type it was given.
            return (T)value;
        }

        /// <summary>
        /// Each Write creates the section and key when they are absent and overwrites an existing
        /// value. Values use ToString, so each has a matching typed Get.
        /// </summary>
        public void Write(string section, string keyName, string strValue)
        {
            InnerIni.WriteINI(section, keyName, strValue, IniFilePath);
        }

        public void Write(string section, string keyName, bool boolValue)
        {
            InnerIni.WriteINI(section, keyName, boolValue.ToString(), IniFilePath);
        }

        public void Write(string section, string keyName, int intValue)
        {
            InnerIni.WriteINI(section, keyName, intValue.ToString(), IniFilePath);
        }

        public void Write(string section, string keyName, float floatValue)
        {
            InnerIni.WriteINI(section, keyName, floatValue.ToString(), IniFilePath);
        }

        public void Write(string section, string keyName, System.Drawing.Color colValue)
        {
            InnerIni.WriteINI(section, keyName, colValue.ToArgb().ToString(), IniFilePath);
        }

        /// <summary>
        /// A null string gives a null array, which is passed straight to the byte-array API. An
        /// unknown encoding name throws from Encoding.GetEncoding.
        /// </summary>
        public byte[] getBytes(string s, string encodingName)
        {
            if (s != null)
            {
                Encoding encoding = Encoding.GetEncoding(encodingName);
                return encoding.GetBytes(s);
            }
            return null;
        }


        /// <summary>
        /// The result is limited by the byte buffer. Only readCount bytes are decoded and then
        /// trimmed, so with the default size of 1024 a longer value comes back shortened.
        /// </summary>
        public string ReadString(string section, string key, string def, string encodingName = "utf-8", int size = 1024)
        {
            var buf = new byte[size];
            var readCount = GetPrivateProfileString(getBytes(section, encodingName), getBytes(key, encodingName), getBytes(def, encodingName), buf, size, IniFilePath);
            return Encoding.GetEncoding(encodingName).GetString(buf, 0, readCount).Trim();
        }

        public bool WriteString(string section, string key, string value, string encodingName = "utf-8")
        {
            return WritePrivateProfileString(getBytes(section, encodingName), getBytes(key, encodingName), getBytes(value, encodingName), IniFilePath);
        }
    }
    #endregion

    #region notification
    /// <summary>
    /// A change-notification base: Set stores a new value and raises events, SuspendNotify and
    /// ResumeNotify silence and re-raise them, and PropertyChangedDetail adds old and new values
    /// for properties registered beforehand.
    /// </summary>
    class NotifyPropertyChangedObject : System.ComponentModel.INotifyPropertyChanged
    {
        public delegate void PropertyChangedDetailEventHandler(object sender, string propertyName, object oldValue, object newValue);
        
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public event PropertyChangedDetailEventHandler PropertyChangedDetail;

        /// <summary>
        /// Only Set and RaisePropertyChanged read this flag. While it is true, Set still stores
        /// values and returns true but raises nothing.
        /// </summary>
        private bool notifySuspended = false;

        /// <summary>
        /// Names registered through RequireChangedDetail. Empty names and duplicates are ignored,
        /// so each name appears at most once, and there is no way to unregister one.
        /// </summary>
        private List<string> needChangedDetailProperties = new List<string>();

        public void RequireChangedDetail(string propertyName)
        {
            if(!string.IsNullOrEmpty(propertyName) && !needChangedDetailProperties.Contains(propertyName))
            {
                needChangedDetailProperties.Add(propertyName);
            }
        }

        public void SuspendNotify()
        {
            notifySuspended = true;
        }

        /// <summary>
        /// Notifications skipped during suspension are not recorded. Only the names passed here are
        /// raised, after the flag is cleared, so passing none means listeners never hear of those
        /// changes.
        /// </summary>
        public void ResumeNotify(string[] propertyNamesToNotify = null)
        {
            notifySuspended = false;
            if (propertyNamesToNotify != null)
            {
                foreach (var p in propertyNamesToNotify)
                    RaisePropertyChanged(p);
            }
        }

        /// <summary>
        /// 通知属性改变
        /// </summary>
        /// <param name="propertyName"></param>
        public void RaisePropertyChanged(string propertyName)
        {
            if (string.IsNullOrEmpty(propertyName)) return;

            // OnPropertyChanged runs even while notifications are suspended. Only the
            // PropertyChanged event is held back, and PropertyChangedDetail is never raised from
            // this path.
            OnPropertyChanged(propertyName);
            if(!notifySuspended && PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
            }
        }

        /// <summary>
        /// Returns true only when the value actually changed under
        /// EqualityComparer&lt;T&gt;.Default, so setting an equal value raises nothing. The field
        /// is assigned before any handler runs, so handlers see the new value.
        /// </summary>
        protected bool Set<T>(string propertyName, ref T field, T value)
        {
            if (!EqualityComparer<T>.Default.Equals(field, value))
            {
                var oldValue = field;
                field = value;
                if (!notifySuspended)
                {
                    OnPropertyChanged(propertyName);
                    if (PropertyChanged != null)
                    {
                        PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
                    }
                    // The detail event carries the old value captured before assignment and the
                    // new field value. It is raised only for names registered with
                    // RequireChangedDetail.
                    if (needChangedDetailProperties.Contains(propertyName))
                    {
                        if (PropertyChangedDetail != null)
                        {
                            PropertyChangedDetail(this, propertyName, oldValue, field);
                        }
                    }
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so a property setter can call
        /// Set(ref field, value) without repeating its own name.
        /// </summary>
        protected bool Set<T>(ref T field, T value, [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            return Set(propertyName, ref field, value);
        }

        protected bool Set<T>(System.Linq.Expressions.Expression<Func<T>> propertyExpression, ref T field, T value)
        {
            // The lambda body must be a member access such as () => Name. Any other expression
            // shape throws InvalidCastException at this cast.
            return Set(((System.Linq.Expressions.MemberExpression)propertyExpression.Body).Member.Name, ref field, value);
        }

        /// <summary>
        /// A hook for subclasses, called before the PropertyChanged event, from both Set and
        /// RaisePropertyChanged.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName) { }
    }

    #endregion

    /// <summary>
    /// Gathers the registration and VIP checks and the prompts that depend on them. Most members
    /// read Account, App build flags or AppSettings, and the dialogs go through helpers with a view
    /// model as owner.
    /// </summary>
    static class RegisterMgr
    {
        public static bool IsRegistered
        {
            get
            {
                // WPS and Evviria builds use their own VIP flag. Elsewhere IsLicenseRegistered is
                // always false, so Account.IsActived decides.
                return App.IsWPS ? WpsModel.IsVip : (App.IsEvviria ? EvviriaModel.IsVip : (IsLicenseRegistered || Account.IsActived));
            }

        }

        /// <summary>
        /// Both license-code properties are constant false, so license-code state never affects any
        /// check in this class.
        /// </summary>
        public static bool OnlyLicenseCode { get { return false; } }

        public static bool IsLicenseRegistered { get { return false; } }

        public static int VIPDaysLeft { get { return Account.VIPDaysLeft; } }

        public static Zenvitor.CommUtilities.Native.Passport.PassportInfo.PassportLicenseType GetLicenseType
        {
            get { return Account.LicenseType; }
        }

        /// <summary>
        /// Evviria builds allow 3 trial minutes; others allow 1.
        /// </summary>
        public static int TrialRecMinutes
        {
            get { return App.IsEvviria ? 3 : 1; }
        }

        /// <summary>
        /// Always returns an empty string.
        /// </summary>
        public static string GetRegisteredEmail() { return ""; }

        /// <summary>
        /// Set by InitializeDetailedTrialRemider so that its tip lists and event handlers are set
        /// up once per process.
        /// </summary>
        private static bool detailedRrialReminderInitialized = false;

        private static log4net.ILog log = log4net.LogManager.GetLogger(typeof(RegisterMgr));

        /// <summary>
        /// 试用版提醒[#time#]分钟限制，是否继续录制
        /// </summary>
        public static bool TrialRecContinue { get; set; } = true;

        /// <summary>
        /// 提示试用版功能限制
        /// </summary>
        public static void WarnTrial(bool disableTrial = false, System.ComponentModel.INotifyPropertyChanged onwerVM = null, Action action = null)
        {
            // TrialRecContinue is reset before any early return. Registered users, WPS and Evviria
            // builds, and the detailed tip all leave it true; only ShowLimitedWindow can make it
            // false.
            TrialRecContinue = true;
            // IsRegistered already covers the two build flags through their own VIP checks. The
            // separate flags here also skip the prompt for non-VIP users of those builds.
            if (IsRegistered || App.IsWPS || App.IsEvviria) return;

            if (AppSettings.DetailedTrialTip)
            {
                WarnTrialWithDetails();
                return;
            }

            if (Account.UseNativeCommon)
            {
                // Only a camera view model that can record webcam takes the camera branch. A null
                // owner, or any other owner, leaves the native window handle alone.
                var isCameraView = (onwerVM != null && UIRecOptions.Instance.CanRecordWebcam && onwerVM.Equals(ViewModels.CameraRecordingViewModel.Instance));
                if (isCameraView)
                {
                    // The native limit window uses CommWindowInfo.Handle, so it is pointed at the
                    // camera window for the duration of the dialog and set back afterwards.
                    CommNative.CommWindowInfo.Handle = ViewModels.CameraRecordingViewModel.Instance.Handle;
                }
                Wrapper.APIWrapper.SetForegroundWindow(MainWindow.Instance.Handle);
                if (action == null)
                {
                    // Without a callback, disableTrial is ignored and true is always passed. A
                    // callback is forwarded together with the caller's disableTrial.
                    TrialRecContinue = CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(true, null);
                }
                else
                {
                    TrialRecContinue = CommUtilities.Native.Passport.Passport.Instance.ShowLimitedWindow(disableTrial, action);
                }
                if (TrialRecContinue)
                {
                    // Counted only when the native window reports that recording may continue.
                    BehaviorStatistics.AddNewCount(RecordManager.EmptySecession, "purchase_window_clicks_of_trial", 1);
                }
                if (isCameraView)
                {
                    // Restores the handle to the main window. This runs only after
                    // ShowLimitedWindow returns normally.
                    CommNative.CommWindowInfo.Handle = MainWindow.Instance.Handle;
                }
                return;
            }

            // Non-native path: the owner defaults to the main view model. TrialRecContinue stays
            // true here.
            Helpers.NotVipFunctionLimitDialogHelper.Show(onwerVM ?? ViewModels.ViewModelLocator.Instance.Main, disableTrial);
        }

        /// <summary>
        /// A logged-in user goes straight to the payment page. Otherwise the login dialog is shown
        /// first, when allowed.
        /// </summary>
        public static void WarnNotVipFunctionLimit(bool isDisplayLogin = true)
        {
            if (Account.IsLogged)
            {
                Account.DisplayPay(PurchaseSource.MainWindow);
            }
            else
            {
                if (isDisplayLogin)
                {
                    Account.DisplayLogin();
                    // Re-checks after login with isDisplayLogin false, so recursion stops at one
                    // level. If the user is now logged in, the payment page follows; otherwise
                    // nothing more is shown.
                    WarnNotVipFunctionLimit(false);
                }
            }
        }

        public static bool WarnWpsTrial(ViewModels.WpsTrialTipDialogViewModel.ContentType type, string position, System.ComponentModel.INotifyPropertyChanged onwerVM = null)
        {
            // Outside the build matching this flag, no dialog is shown and false is returned.
            return App.IsWPS ? Helpers.WpsTrialTipDialogHelper.Show(onwerVM ?? ViewModels.ViewModelLocator.Instance.Main, type, position) : false;
        }

        /// <summary>
        /// This overload checks App.IsEvviria and returns false in any other build.
        /// </summary>
        public static bool WarnWpsTrial(ViewModels.EvviriaTrialTipDialogViewModel.ContentType type, string position, System.ComponentModel.INotifyPropertyChanged onwerVM = null)
        {
            return App.IsEvviria ? Helpers.EvviriaTrialTipDialogHelper.Show(onwerVM ?? ViewModels.ViewModelLocator.Instance.Main, type, position) : false;
        }

        public static void VipCountDown(System.ComponentModel.INotifyPropertyChanged onwerVM = null)
        {
            if (App.IsWPS || App.IsEvviria) return;
            // Prompts only in the last three days: VIPDaysLeft of 1, 2 or 3. Zero, negative values
            // and anything above 3 are skipped.
            if (VIPDaysLeft > 0 && VIPDaysLeft <= 3)
            {
                // The day of the month acts as a once-per-day marker. If the stored value is "14"
                // and today is the 15th, "15" is saved and the dialog is shown; a second call the
                // same day shows nothing.
                var dayTime = DateTime.Now.Day.ToString();
                if (AppSettings.VIPLeftTipTime != dayTime)
                {
                    AppSettings.VIPLeftTipTime = dayTime;
                    Helpers.ExpiringVipTipDialogHelper.Show(onwerVM ?? ViewModels.ViewModelLocator.Instance.Main);
                }
            }
        }

        public static void VipRecCloudRemind(System.ComponentModel.INotifyPropertyChanged onwerVM = null)
        {
            if (Account.IsActived && Account.IsLogged)
            {
                var isRemind = false;
                // An empty stored time means no reminder has been shown yet, so the first
                // qualifying call always shows the dialog.
                if (AppSettings.LastVipRemindTime == "")
                {
                    isRemind = true;
                }
                else
                {
                    // span.Days counts whole days only. A reminder stored 6 days 23 hours ago
                    // gives 6 and is skipped; at 7 days it is shown again. A stored value that
                    // cannot be parsed makes Convert.ToDateTime throw.
                    TimeSpan span = DateTime.Now.Subtract(Convert.ToDateTime(AppSettings.LastVipRemindTime));
                    if (span.Days >= 7) isRemind = true;
                }
                if (isRemind)
                {
                    Helpers.VipRecCloudDialogHelper.Show(onwerVM ?? ViewModels.ViewModelLocator.Instance.Main);
                    // The time is saved only after the dialog is shown, so each shown reminder
                    // restarts the seven-day interval.
                    AppSettings.LastVipRemindTime = System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss ");
                }
            }
        }

        public static bool ShowOrderIcon() 
        { 
            var isActived = Account.UseNativeCommon;
            // The order icon is shown exactly when IsRegistered is false.
            return !IsRegistered;
        }

        private static void WarnTrialWithDetails()
        {
            // The first call builds the tip lists and attaches handlers. Later calls only refresh
            // the per-user flags below before showing the dialog.
            if (!detailedRrialReminderInitialized)
            {
                InitializeDetailedTrialRemider();
            }
            var isNotLogin = !Account.IsLogged;
            // These flags are set again on every call, so each dialog reflects the current login,
            // expiry and trial state: register and login only when logged out, renew only for a
            // logged-in expired account.
            Zenvitor.UI.Prompts.Trial.TrialReminder.ShowRegister = isNotLogin;
            Zenvitor.UI.Prompts.Trial.TrialReminder.ShowLogin = isNotLogin;
            Zenvitor.UI.Prompts.Trial.TrialReminder.NeedRenew = (Account.IsLogged && Account.IsExpired);
            Zenvitor.UI.Prompts.Trial.TrialReminder.NeedGetVIP = (!Account.IsLogged || Account.IsTrial);
            Zenvitor.UI.Prompts.Trial.TrialReminder.ShowFreeFoot = false;
            Zenvitor.UI.Prompts.Trial.TrialReminder.ShowDialog(MainWindow.Instance.GetHandle());
        }

        private static void InitializeDetailedTrialRemider()
        {
            // The flag is set before setup. The handlers attached below are static events, so
            // running this again would attach every handler twice.
            detailedRrialReminderInitialized = true;
            UI.Prompts.Trial.TrialReminder.HeaderText = App.Name;
            UI.Prompts.Trial.TrialReminder.HeaderIcon = Helpers.ImageResFileHelper.GetSvgImage("screenRecorderPro3");
            UI.Prompts.Trial.TrialReminder.ShowDefaltTips = false;
            // Three tip lists with the same nine entries, in the same order, for the logged-out,
            // free and VIP states. Valid = false marks the entries that state lacks. The "[#min#]"
            // placeholder is filled with 3 in both non-VIP lists.
            UI.Prompts.Trial.TrialReminder.NonTips = new List<UI.Prompts.Trial.TrialTip> { 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RecDurationLimit").Replace("[#min#]", "3")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiRecModes")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiFormats")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RealTimeEdit"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("CreateRecTasks"), Valid = false }, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("FollowRec"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("VideoNoWatermark"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("ScreenshotNoWatermark"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("EditVideos"), Valid = false}
            };
            UI.Prompts.Trial.TrialReminder.FreeTips = new List<UI.Prompts.Trial.TrialTip> { 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RecDurationLimit").Replace("[#min#]", "3")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiRecModes")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiFormats")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RealTimeEdit")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("CreateRecTasks")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("FollowRec")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("VideoNoWatermark"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("ScreenshotNoWatermark"), Valid = false}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("EditVideos"), Valid = false}
            };
            UI.Prompts.Trial.TrialReminder.VipTips = new List<UI.Prompts.Trial.TrialTip> { 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RecDurationNoLimit")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiRecModes")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("MutiFormats")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("RealTimeEdit")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("CreateRecTasks") }, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("FollowRec")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("VideoNoWatermark")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("ScreenshotNoWatermark")}, 
                new UI.Prompts.Trial.TrialTip{ Desc = Localization.Localization.Get("EditVideos")}
            };
            UI.Prompts.Trial.TrialReminder.OnRegister += (trialReminderWindow) => 
            { 
                // The reminder is hidden before the account dialog opens and closed after it
                // returns. The null-conditional calls allow a null window argument.
                trialReminderWindow?.Hide(); 
                Account.DisplayRegister(); 
                trialReminderWindow?.Close(); 
            };
            UI.Prompts.Trial.TrialReminder.OnBuyNow += (trialReminderWindow) => 
            {
                // Only opens the purchase URL. The reminder window stays open, unlike in the
                // register and login handlers.
                Zenvitor.CommUtilities.Native.Utils.OpenPurcheUrl(Urls.Purchase);
            };
            UI.Prompts.Trial.TrialReminder.OnLogin += (trialReminderWindow) => 
            {
                trialReminderWindow?.Hide(); 
                Account.DisplayLogin(); 
                trialReminderWindow?.Close(); 
            };
        }
    }
}
