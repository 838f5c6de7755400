/*
 * Wraps the native media library through P/Invoke. Most wrappers turn .NET strings into UTF-8 byte
 * arrays before the call, while a few parameters are marshalled as ANSI or UTF-16 by attribute.
 * Playback calls take the handle returned by OpenMedia, filter and subtitle setters pass value
 * structs or paths, and ffmpeg-style jobs go through FFMpegCommand as one '|'-separated string.
 * TimelineSet remembers the last frame size and background it sent, so repeated preview calls skip
 * the native call. The capture helpers shorten long output paths and reuse thumbnails already on
 * disk, and NotifyModelBase raises PropertyChanged only when a value actually changes.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;


namespace Zenvitor.Media.Editing
{
	public class MediaLib
	{
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr AnalyzeMedia(byte[] path);
		/// <summary>
		/// The string overload holds FFMpegLock for the whole native analysis, so it waits for, and
		/// blocks, any other code that locks the same public object.
		/// </summary>
		public static IntPtr AnalyzeMedia(string path)
		{
            lock (FFMpegLock)
            {
                Console.WriteLine("----AnalyzeMedia start:  path = " + path);
                return AnalyzeMedia(Encoding.UTF8.GetBytes(path));
            }
			
		}
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr BuildIndex(byte[] path);
		public static IntPtr BuildIndex(string path)
		{
			return BuildIndex(Encoding.UTF8.GetBytes(path));
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr BlackSurface();
        /// <summary>
        /// The whole command line travels as one UTF-8 byte array. Callers in this document
        /// separate the program name and each argument with '|', as in ReverseMedia below.
        /// </summary>
        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int FFMpegCommand(byte[] argv);

        /// <summary>
        /// Unlike the byte-array imports, the string array here uses the default ANSI marshalling.
        /// </summary>
        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int SetFFMpegState(int argc, [In] string[] argv);

        #region add for Editing
        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int Init(bool debugmode);
		/// <summary>
		/// Both strings are marshalled as ANSI (LPStr), not UTF-8.
		/// </summary>
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int Initialize([MarshalAs(UnmanagedType.LPStr)] string company, [MarshalAs(UnmanagedType.LPStr)]string product, bool debugmode);

        /// <summary>
        /// The delegate is handed to native code, which may call it later. The caller must keep the
        /// delegate instance referenced for as long as it stays registered, or the garbage
        /// collector may collect it. The same holds for SetErrorLogCallback and
        /// SetProgressCallback.
        /// </summary>
        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int SetRenderCallback(IntPtr id, RenderCallback callback);

        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int SetErrorLogCallback(LogCallback callback);
        
		[DllImport("MediaLib.dll", EntryPoint = "OpenMedia", CallingConvention = CallingConvention.Cdecl)]
		private static extern IntPtr _OpenMedia(byte[] path, bool audiodisable, bool paused, float seeksecond);
        public static IntPtr OpenMedia(string path, bool audiodisable, bool paused, float seeksecond)
		{
            // Whatever path is given, the native open receives "custom". That is the same source
            // name MediaEditor.Init_Source stores in the task's in_file and ReverseMedia passes to
            // ffmpeg after SetRevertVideoContext.
            path = "custom";
            return _OpenMedia(Encoding.UTF8.GetBytes(path), audiodisable, paused, seeksecond);
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void ClearSource();

		[DllImport("MediaLib.dll", EntryPoint = "CloseMedia", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _CloseMedia(IntPtr id);
        public static int CloseMedia(IntPtr id)
        {
            return _CloseMedia(id);
        }

		/// <summary>
		/// The native side fills the caller's MediaInfo in place through the ref parameter.
		/// </summary>
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int GetMediaInfo(IntPtr id, ref MediaInfo mi);

		[DllImport("MediaLib.dll", EntryPoint = "Play", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _Play(IntPtr id);
		/// <summary>
		/// Play and the control wrappers below take the handle returned by OpenMedia and return the
		/// native int status unchanged.
		/// </summary>
		public static int Play(IntPtr id)
		{
			return _Play(id);
		}

		[DllImport("MediaLib.dll", EntryPoint = "TogglePause", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _TogglePause(IntPtr id);
		public static int TogglePause(IntPtr id)
		{
			return _TogglePause(id);
		}

		[DllImport("MediaLib.dll", EntryPoint = "Pause", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _Pause(IntPtr id);
		public static int Pause(IntPtr id)
		{
			return _Pause(id);
		}

		[DllImport("MediaLib.dll", EntryPoint = "Resume", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _Resume(IntPtr id);
		public static int Resume(IntPtr id)
		{
			return _Resume(id);
		}

		[DllImport("MediaLib.dll", EntryPoint = "SetVolume", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _SetVolume(IntPtr id, int value);
		public static int SetVolume(IntPtr id, int value)
		{
			return _SetVolume(id, value);
		}

		[DllImport("MediaLib.dll", EntryPoint = "Seek", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _Seek(IntPtr id, double second);
		/// <summary>
		/// The position is given in seconds as a double, so fractions of a second can be passed.
		/// </summary>
		public static int Seek(IntPtr id, double second)
		{
			return _Seek(id, second);
		}

		[DllImport("MediaLib.dll", EntryPoint = "NextFrame", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _NextFrame(IntPtr id);
		public static int NextFrame(IntPtr id)
		{
			return _NextFrame(id);
		}

		[DllImport("MediaLib.dll", EntryPoint = "PreFrame", CallingConvention = CallingConvention.Cdecl)]
		private static extern int _PreFrame(IntPtr id);
		public static int PreFrame(IntPtr id)
		{
			return _PreFrame(id);
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int SetConvertState(int state);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		[Obsolete]
		public static extern void SetParameter(float Saturation, float Hue, float Brightness, float Contrast, float Highlights, float Shadows);
		/// <summary>
		/// Forwards to the obsolete SetParameter; SetColorAdjustParamenter below takes the same
		/// kind of adjustment as a single context struct.
		/// </summary>
		[Obsolete]
		public static void AdjustColor(float Saturation, float Hue, float Brightness, float Contrast, float Highlights, float Shadows)
		{
			SetParameter(Saturation, Hue, Brightness, Contrast, Highlights, Shadows);
		}

		/// <summary>
		/// The filter setters from here to SetPreviewParameter pass their context structs by value,
		/// so later changes to the caller's struct do not reach native code without another call.
		/// </summary>
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetColorAdjustParamenter(ColorAdjustContext context);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetDeLogoParameter(DeLogoContext context);

		public static void SetDeLogoParameter2(DeLogoContext context)
		{
			SetDeLogoParameter(context);
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetChromaParamenter(ChromaKeyContext context);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void ResetFilterParamenter();

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetImageEnhanceParamenter(ImageEnhanceContext context);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void SetPreviewParameter(PreviewContext context);

		#region Subtitle
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		private static extern long GetAssDuration(byte[] path);
		/// <summary>
		/// The native value is divided by 1000 and rounded to three decimals, so 83456 becomes
		/// 83.456. A blank or missing path returns 0 without any native call, and any exception
		/// returns -1, so callers can tell these two cases apart.
		/// </summary>
		public static double GetAssDuration(string path)
		{
			try
			{
				if (string.IsNullOrWhiteSpace(path) || !File.Exists(path))
				{
					return 0;
				}
				return Math.Round(GetAssDuration(Encoding.UTF8.GetBytes(path)) * 1.0 / 1000, 3);
			}
			catch (Exception)
			{
				return -1;
			}
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		private static extern void SetPreviewAss(byte[] path);
		public static void SetPreviewAss(string path)
		{
			// A null path throws ArgumentNullException from Encoding.GetBytes before native code
			// is reached; the same applies to SetCacheAss and the size helpers.
			SetPreviewAss(Encoding.UTF8.GetBytes(path));
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		private static extern void SetCacheAss(byte[] path);
		public static void SetCacheAss(string path)
		{
			SetCacheAss(Encoding.UTF8.GetBytes(path));
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		private static extern SubtitleSize GetAssEventSize(int width, int height, float ts, byte[] name);
		public static SubtitleSize GetAssEventSize(int width, int height, float ts, string name)
		{
			return GetAssEventSize(width, height, ts, Encoding.UTF8.GetBytes(name));
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		private static extern SubtitleSize GetAssPreviewSize(int width, int height, float ts, byte[] name, byte[] path);
		/// <summary>
		/// Both the name and the path are UTF-8 encoded, and the size struct is returned by value
		/// from native code.
		/// </summary>
		public static SubtitleSize GetAssPreviewSize(int width, int height, float ts, string name, string path)
		{
			return GetAssPreviewSize(width, height, ts, Encoding.UTF8.GetBytes(name), Encoding.UTF8.GetBytes(path));
		}
		#endregion

		/// <summary>
		/// bgimage uses the default ANSI marshalling, unlike the UTF-8 paths elsewhere.
		/// </summary>
		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr TimelineSetting(int frameRate, int frameWidth, int frameHeight, int sampleRate, int channels, int backColor, string bgimage, bool isexport);
		/// <summary>
		/// Cache of the last values sent through TimelineSet, compared on the next call to decide
		/// whether it can return early.
		/// </summary>
		private static Size outputSize = new Size();
		private static int backbackgroundColor;
		private static string backbackgroundPicture;
		/// <summary>
		/// Outside export, the early return compares only the frame size, the background color and
		/// the picture. The first call with the default bgimage always goes through, because the
		/// cached picture starts as null rather than "".
		/// </summary>
		public static void TimelineSet(int frameRate, int frameWidth, int frameHeight, int sampleRate, int channels, int backColor = 0, bool isexport = false, string bgimage = "")
		{
			if (!isexport && frameWidth == outputSize.Width && frameHeight == outputSize.Height && backbackgroundColor == backColor && backbackgroundPicture == bgimage)
			{
				// no update
				return;
			}
			backbackgroundColor = backColor;
			backbackgroundPicture = bgimage;
			TimelineSetting(frameRate, frameWidth, frameHeight, sampleRate, channels, backColor, bgimage, isexport);
			// An export at the cached size clears the cached size. Example: after a 1920x1080
			// preview, an export at 1920x1080 sets the cache to 0x0, so the next 1920x1080 preview
			// call no longer matches and reaches native code again.
			if (isexport && frameWidth == outputSize.Width && frameHeight == outputSize.Height)
			{
				outputSize = new Size();
			}
			else
			{
				outputSize = new Size(frameWidth, frameHeight);
			}
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int SetPreviewSize(int width, int height);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int SplitAudio(byte[] path, [MarshalAs(UnmanagedType.LPStr)]string pcmname);
		/// <summary>
		/// The source file name is UTF-8 encoded, while pcmname is marshalled as ANSI.
		/// </summary>
		public static int MakeSplitAudio(string filename, string pcmname)
		{
			return SplitAudio(Encoding.UTF8.GetBytes(filename), pcmname);
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int SetProgressCallback(CSCallback callback);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern void ImportSource(byte[] clipname);

        /// <summary>
        /// Public so other code can serialize native work with it; in this document only
        /// AnalyzeMedia(string) takes it.
        /// </summary>
        public static readonly object FFMpegLock = new object();

        /// <summary>
        /// Builds a script of LoadPlugin, LoadVirtualDubPlugin and Import lines for files under
        /// avs\plugins and avs\scripts in the application's base directory, and sends it to
        /// ImportSource as UTF-8. Lines starting with # are comment lines in the script and load
        /// nothing.
        /// </summary>
        public static void InitImport()
		{
		    // Trimming the trailing backslash keeps the joined paths below from containing a
		    // double backslash.
		    string filterplugindir = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\');

			string str = $@"
                    LoadPlugin(""{filterplugindir}\avs\plugins\ChangeHUE.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\AddGrainC.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\channelmixer.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\ColorLooks.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\EffectsMany.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\ImageSeq.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\ImageSequence.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\Mosaic.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\Rotate.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\StaticNoiseC.dll"")
                    #LoadPlugin(""{filterplugindir}\avs\plugins\TransAll.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\TTweak.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\TurnsTile.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\variableblur.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\zoom.dll"")
                    #LoadPlugin(""{filterplugindir}\avs\plugins\Transforms.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\freeframe.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\GraMaMa.dll"")
                    LoadPlugin(""{filterplugindir}\avs\plugins\GScript.dll"")
                    LoadVirtualDubPlugin(""{filterplugindir}\avs\plugins\BoxBlur.vdf"", ""BoxBlur"")                    
                    #LoadPlugin(""{filterplugindir}\ffms2.dll"")
                    #Import(""{filterplugindir}\avs\scripts\util.avs"")
                    Import(""{filterplugindir}\avs\scripts\SoftWipe.avsi"")
                ";
			byte[] script = Encoding.UTF8.GetBytes(str);
			ImportSource(script);
		}

        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr CaptureImage(byte[] filename, float second, [MarshalAs(UnmanagedType.LPWStr)]string entityCover, int height);
        public static void CapturePicture(string filename, string entityCover, float second = 1, int height = 0)
        {
            // Paths longer than 220 characters get their file name cut so that the directory, the
            // kept name and the extension total 200 characters, then "~" and the extension are
            // appended. Example: a 150-character directory with ".jpg" keeps 46 name characters.
            // If the directory and extension together exceed 200 characters, the Substring length
            // is negative and ArgumentOutOfRangeException is thrown.
            var fi = new FileInfo(entityCover);
            var path = fi.FullName;
            if (path.Length > 220)
            {
                var dir = fi.DirectoryName;
                var ext = fi.Extension;
                var filenoextension = Path.GetFileNameWithoutExtension(path);
                entityCover = Path.Combine(dir, filenoextension.Substring(0, 200 - (dir?.Length ?? 0) - ext.Length) + "~" + ext);
            }
            Console.WriteLine("----CapturePicture");
            // The shortened path and the native return value are both discarded here;
            // CaptureImage(string) below returns the path actually used.
            CaptureImage(Encoding.UTF8.GetBytes(filename), second, entityCover, height);
        }

        /// <summary>
        /// 由视频截取图片
        /// </summary>
        /// <param name="filename"></param>
        /// <param name="second"></param>
        /// <param name="entityCover"></param>
        public static string CaptureImage(string filename, float second, string entityCover, int height = 0)
        {
            var fi = new FileInfo(entityCover);
            var path = fi.FullName;
            if (path.Length > 220)
            {
                var dir = fi.DirectoryName;
                var ext = fi.Extension;
                var filenoextension = Path.GetFileNameWithoutExtension(path);
                entityCover = Path.Combine(dir, filenoextension.Substring(0, 200 - (dir?.Length ?? 0) - ext.Length) + "~" + ext);
            }
            Console.WriteLine("----CapturePicture:" + height.ToString());
            CaptureImage(Encoding.UTF8.GetBytes(filename), second, entityCover, height);
            // Callers should read the image from this returned path, which may differ from the
            // entityCover they passed in.
            return entityCover;
        }

        /// <summary>
        /// CharSet.Unicode makes both strings UTF-16 here.
        /// </summary>
        [DllImport("MediaLib.dll", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr CaptureHEIC(string filename, [MarshalAs(UnmanagedType.LPWStr)]string entityCover);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr CaptureImages(byte[] filename, long[] second, int size, [MarshalAs(UnmanagedType.LPWStr)]string entityCover);
		/// <summary>
		/// Synchronized on a static method locks on the MediaLib type, so concurrent calls run one
		/// at a time.
		/// </summary>
		[MethodImpl(MethodImplOptions.Synchronized)]
		public static string[] CaptureImages(string filename, long[] seconds, string dir)
		{
			try
			{
				// A failure to create the folder is ignored; the capture still runs and the
				// expected paths are still returned.
				System.IO.Directory.CreateDirectory(dir);
			}
			catch { }
			// Seconds whose "__{second}.jpg" already exists in dir are skipped. Example: for
			// seconds {0, 5000} with __0.jpg present, only 5000 is sent to native code.
			var need = seconds.Where(i => !System.IO.File.Exists(System.IO.Path.Combine(dir, string.Format("__{0}.jpg", i)))).ToArray();
			if (need.Any())
			{
				CaptureImages(Encoding.UTF8.GetBytes(filename), need, need.Length, Path.Combine(dir, "_"));
			}
			// Returns one path per requested second, in the given order, without checking that
			// each file was actually written.
			return seconds.Select(f => System.IO.Path.Combine(dir, string.Format("__{0}.jpg", f))).ToArray();
		}

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern IntPtr SetRevertVideoContext(VideoContext videoContext);

		[DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
		public static extern int SetRevert(bool flag);

		public static IntPtr ReverseMedia(string inputPath, string outputPath, float beginTime, float endTime)
		{
			// The revert context carries the source path, full volume and the begin and end times,
			// and ffmpeg then reads it through the "custom" input name. SetRevert(false) runs
			// after the command returns, and the result is always IntPtr.Zero.
			SetRevertVideoContext(new VideoContext(true)
			{
				header = new MediaHeader
				{
					volume = 100,
					path = inputPath,
					start = beginTime,
					end = endTime
				}
			});
			FFMpegCommand(Encoding.UTF8.GetBytes("ffmpeg.exe|-i|custom|" + outputPath + "|-y"));
			SetRevert(false);
			return IntPtr.Zero;
		}

        [DllImport("MediaLib.dll", CallingConvention = CallingConvention.Cdecl)]
        public static extern int SetCrashReportPath([MarshalAs(UnmanagedType.LPWStr)]string path);
        #endregion
    }

    #region NotifyPropertyChanged
    /// <summary>
    /// Base for bindable models; derived properties call Set, which raises PropertyChanged only
    /// when the stored value really changes.
    /// </summary>
    public class NotifyModelBase : INotifyPropertyChanged
    {
        #region 接口方法实现
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// The event is raised only when there are subscribers; propertyName is filled by the
        /// compiler with the calling member's name.
        /// </summary>
        public virtual void RaisePropertyChanged([System.Runtime.CompilerServices.CallerMemberName]string propertyName = null)
        {
            if (PropertyChanged != null)//判断是否有绑定的属性
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Throws ArgumentException for a null or empty name, which the non-generic overload would
        /// pass on, then raises the plain event with just the name.
        /// </summary>
        public virtual void RaisePropertyChanged<T>([System.Runtime.CompilerServices.CallerMemberName]string propertyName = null, T oldValue = default(T), T newValue = default(T), bool broadcast = false)
        {
            if (string.IsNullOrEmpty(propertyName))
                throw new ArgumentException("This method cannot be called with an empty string", "propertyName");

            RaisePropertyChanged(propertyName);
        }
        #endregion

        #region ....
        /// <summary>
        /// 检查一个委托对应的属性根据新的值是否发生变化，如果发生变化则通知
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="propertyName">在调用该方法时传递调用该方法的属性的名称</param>
        /// <param name="field">该属性使用的变量</param>
        /// <param name="newValue">新值</param>
        /// <returns>true：值发生变化并已通知，false：值未发生变化</returns>
        protected bool Set<T>(string propertyName, ref T field, T newValue = default(T))
        {
            // The default equality comparer decides whether the value changed; an equal value
            // returns false and leaves the field and subscribers untouched.
            if (System.Collections.Generic.EqualityComparer<T>.Default.Equals(field, newValue))
                return false;

            T oldValue = field;

            field = newValue;

            this.RaisePropertyChanged<T>(propertyName, oldValue, field);//通知绑定属性
            return true;
        }

        /// <summary>
        /// The same, naming the property by a lambda: Set(() => Name, ref name, value).
        /// </summary>
        protected bool Set<T>(System.Linq.Expressions.Expression<Func<T>> propertyExpression, ref T field, T newValue = default(T))
        {
            // The lambda body must be a member access such as () => Name; any other expression
            // makes the cast throw InvalidCastException.
            return Set(((System.Linq.Expressions.MemberExpression)propertyExpression.Body).Member.Name, ref field, newValue);
        }

        /// <summary>
        /// The same, named after the calling property: Set(ref name, value).
        /// </summary>
        protected bool Set<T>(ref T field, T newValue = default(T), [System.Runtime.CompilerServices.CallerMemberName] string propertyName = null)
        {
            return Set(propertyName, ref field, newValue);
        }
        #endregion
    }
    #endregion

    /// <summary>
    /// Bindable progress state with Total starting at 100 and Progress at 0. Each setter passes its
    /// own property name as a string, so renaming a property needs that string updated too, or
    /// bindings stop receiving notices.
    /// </summary>
    public class OperateProgress : NotifyModelBase
    {
        private int total = 100;
        public int Total
        {
            get { return total; }
            set { this.Set("Total", ref total, value); }
        }
        private int progress = 0;
        public int Progress
        {
            get { return progress; }
            set { this.Set("Progress", ref progress, value); }
        }

        private bool isOperating = false;
        public bool IsOperating
        {
            get { return isOperating; }
            set { this.Set("IsOperating", ref isOperating, value); }
        }

        private string content = string.Empty;
        public string Content
        {
            get { return content; }
            set { this.Set("Content", ref content, value); }
        }
    }
}
