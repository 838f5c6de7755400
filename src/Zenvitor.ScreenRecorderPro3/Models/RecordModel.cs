/*
 * Wraps the recording library's static Rec, RecVideo, RecAudio, RecGame and RecWebcam types behind
 * one static model that supplies option lists for the UI, holds the chosen audio devices, and
 * starts up and releases the recorder. InitRecorder, called directly or on a worker task through
 * InitRecorderAsyc, runs Rec.Init. It then fills empty settings with defaults, sets the
 * device-presence flags, picks the devices and finally probes system DLLs. UninitRecorder stops
 * the monitors and releases Rec. Most list properties forward to the library and give an empty
 * array when it has none, so callers need not check for null. The device choice is shared static
 * state: a device set through the properties wins over the virtual default that
 * AppSettings.AudioCollectStronger selects.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Windows.Media.Animation;
using Zenvitor.Utils.Record;
using Zenvitor.Utils.WinAPI;
using log4net;
using Microsoft.Win32;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    /// <summary>
    /// 录制视频用的Model
    /// </summary>
    static public class RecordModel
    {
        /// <summary>
        /// Starts with an empty handler so Invoke never meets a null delegate when nobody has
        /// subscribed. Only InitRecorderAsyc raises it, on its worker thread, and it does so even
        /// when Rec.Init failed.
        /// </summary>
        public static event Action InitializeDone = () => { };

        static ILog log = LogManager.GetLogger(typeof(RecordModel));

        public static Rectangle SelectedRegion { get; set; } = Rectangle.Empty;
        /// <summary>
        /// Indicates whether we have called Rec.Init() to init all our components.
        /// </summary>
        public static bool IsInitialized { get; private set; } = false;
        /// <summary>
        /// 可用的预设区域
        /// </summary>
        public static string[] PresetRegions
        {
            get
            {
                if (RecVideo.VideoPresetRegions == null)
                {
                    return new string[] { };
                }
                return RecVideo.VideoPresetRegions;
            }
        }
        /// <summary>
        /// 是否存在声音输出设备（true为存在）
        /// </summary>
        public static bool HasAudioPlaybackDevice { get; private set; } = false;
        /// <summary>
        /// 是否存在声音输入设备（true为存在）
        /// </summary>
        public static bool HasAudioRecordingDevice { get; private set; } = false;
        /// <summary>
        /// 是否支持硬编码
        /// </summary>
        public static bool SupportHardCoding
        {
            get { return Rec.SupportHarewareCoding; }
        }
        /// <summary>
        /// 所有声音输入
        /// </summary>
        public static string[] AudioInputs
        {
            get
            {
                return RecAudio.AudioInputs ?? new string[] { };
            }
        }
        /// <summary>
        /// 所有音频设备
        /// </summary>
        public static AudioDevice[] AudioDevices
        {
            get
            {
                return RecAudio.AudioDevices ?? new AudioDevice[] { };
            }
        }
        /// <summary>
        /// 所有输出的视频格式
        /// </summary>
        public static string[] VideoFileFormats
        {
            get { return RecVideo.OutputFormats ?? new string[] { }; }
        }
        /// <summary>
        /// 所有输出的音频格式
        /// </summary>
        public static string[] AudioFileFormats
        {
            get { return RecAudio.OutputFormats ?? new string[] { }; }
        }
        /// <summary>
        /// 所有音频采样率
        /// </summary>
        public static int[] AudioFrequencys
        {
            // Falls back to a single 44100 rate instead of an empty array, so a sample rate is
            // always available to choose.
            get { return RecAudio.AudioFrequencys ?? new int[] { 44100 }; }
        }
        /// <summary>
        /// 所有可选比特率
        /// </summary>
        public static List<int> Bitrates
        {
            // Each read builds a new list with 0 in front, e.g. library bitrates {1000, 2000} give
            // [0, 1000, 2000].
            get { return AddZeroBitrates(RecVideo.Bitrates); }
        }
        /// <summary>
        /// 所有可选帧率
        /// </summary>
        public static float[] FrameRates
        {
            get
            {
                // ToList gives a separate list, so appending 120 below does not touch the
                // library's array.
                var list = (RecVideo.FrameRates ?? new float[]{}).ToList();
	            // In game mode 120 fps is added when missing; it goes at the end, so the result is
	            // not re-sorted.
	            if (App.IsGame && !list.Contains(120))
	            {
		            list.Add(120);
	            }
                return list.ToArray();
            }
        }
		public static float[] GifFrameRates
		{
            get
            {
                return new float[] { 3, 5, 8, 10 };
            }
		}
        /// <summary>
        /// 所有可选视频质量
        /// </summary>
        public static string[] VideoPrioritys
        {
            get { return new string[] { "Performance", "Balance", "Quality" }; }
        }
        /// <summary>
        /// 所有可选声音质量（这里是文件的质量，和录制时的质量不同，请区分）
        /// </summary>
        public static string[] AudioQualities
        {
            get { return RecAudio.AudioQualitys ?? new string[] { }; }
        }
        /// <summary>
        /// 所有可选区域大小
        /// </summary>
        public static float[] ZoomRatios
        {
            get { return new float[] { 0.25f, 0.5f, 0.75f }; }
        }
        public static int[] SpotLightRatios
        {
            get { return new int[] { 30, 40, 50, 70 }; }
        }
        /// <summary>
        /// 是否支持指定格式的视频输出
        /// </summary>
        /// <param name="fmt"></param>
        /// <returns></returns>
        public static bool IsSupportedFileFormat(string fmt)
        {
            // Compares the upper-cased forms, so "mp4" matches "MP4"; a null or empty fmt gives
            // false without looking at the list.
            return !string.IsNullOrEmpty(fmt)
                   && VideoFileFormats.Any(str => str.ToUpper() == fmt.ToUpper());
        }

        /// <summary>
        /// The GUID "default" is the same string InitDevice checks for to select these two shared
        /// instances.
        /// </summary>
        public static AudioDevice DefaultInputAudioDevice { get; } = new AudioDevice
        {
            GUID = "default",
            Type = enumAudioDeviceType.Input
        };

        public static AudioDevice DefaultOutputAudioDevice { get; } = new AudioDevice
        {
            GUID = "default",
            Type = enumAudioDeviceType.Output
        };

        /// <summary>
        /// Null means no custom choice; the getters then return a virtual device instead.
        /// </summary>
        static AudioDevice customUsingSystemSoundDevice = null;
        static AudioDevice customUsingMicrophoneDevice = null;

        public static AudioDevice UsingSystemSoundDevice
        {
            get
            {
                // The setting is read on every get, so changing AudioCollectStronger switches
                // between the Conf and All virtual devices on the next read, unless a custom
                // device is set.
                if (AppSettings.AudioCollectStronger)
                {
                    return customUsingSystemSoundDevice ?? AudioDevice.VirtualConfPlaybackDevice;
                }
                return customUsingSystemSoundDevice ?? AudioDevice.VirtualAllPlaybackDevice;
            }
            set
            {
                // Assigning null clears the custom choice and brings back the virtual fallback;
                // InitDevice does this when no device matches the saved GUID.
                customUsingSystemSoundDevice = value;
                log.InfoFormat("Custom set system sound device to {0}.", customUsingSystemSoundDevice?.ToString() ?? "null");
            }
        }

        public static AudioDevice UsingMicrophoneDevice
        {
            get
            {
                if (AppSettings.AudioCollectStronger)
                {
                    return customUsingMicrophoneDevice ?? AudioDevice.VirtualConfRecordingDevice;
                }
                return customUsingMicrophoneDevice ?? AudioDevice.VirtualAllRecordingDevice;
            }
            set
            {
                customUsingMicrophoneDevice = value;
                log.InfoFormat("Custom set microphone device to {0}.", customUsingMicrophoneDevice?.ToString() ?? "null");
            }
        }

        public static enumAudioQuality UsingAudioQuality
        {
            get
            {
                // Matches the setting string against each enum name. If nothing matches, for
                // example an empty or unknown value, the setting is overwritten with the library
                // default and that default is returned, so later reads match directly.
                foreach (var quality in Enum.GetValues(typeof(enumAudioQuality)) as enumAudioQuality[])
                {
                    if (quality.ToString() == AppSettings.RecAudioQuality)
                    {
                        return quality;
                    }
                }
                AppSettings.RecAudioQuality = RecAudio.DefaultOptions.Quality.ToString();
                return RecAudio.DefaultOptions.Quality;
            }

        }

        /// <summary>
        /// OnlySound, RecordOnDevice and Hide are aliases with the same value as None, so they
        /// compare equal to None and a stored 0 cannot tell them apart.
        /// </summary>
        public enum SupportedRegionMode
        {
            None,
            Fullscreen,
            Custom,
            AroundMouse,
            FixedSize,
            Game,
            Window,
            // No desktop region: only sound and/or the webcam are recorded.
            OnlySound = None,
            RecordOnDevice = None,
            Hide = None,
        }

        public static void InitRecorderAsyc()
        {
            // Does nothing once initialized, and InitializeDone is then not raised again, so a
            // subscriber added later must also check IsInitialized.
            if (!IsInitialized)
            {
                log.Info("Init recorder asyc...");
                Task.Factory.StartNew(() =>
                {
                    InitRecorder();
                    // Raised after InitRecorder returns, whether or not Rec.Init succeeded, on the
                    // task's thread-pool thread.
                    InitializeDone.Invoke();
                });
            }
        }

        public static void InitRecorder()
        {
            if (IsInitialized) return;

            log.Info("Init recorder...");

            //初始化Rec相关参数
            try
            {
                // The fourth argument is true exactly when AutoDump is non-zero.
                Rec.Init(true, true, true, AppSettings.AutoDump != 0);
                SetAutoCrashReportInfo();

                Rec.SaveStructFile(true);

                // Set only after Init, the crash info and SaveStructFile all succeed; on an
                // exception it stays false, so a later call tries again.
                IsInitialized = true;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to init Rec, {0}.", e.Message);
                // On failure the versions of WXMedia.dll and libffmpeg.dll in the current
                // directory are sent with the full exception text; an error while reading them is
                // only logged.
                try
                {
	                var dllPathWXMedia = System.IO.Path.Combine(Environment.CurrentDirectory, "WXMedia.dll");
	                var dllPathFFmpeg = System.IO.Path.Combine(Environment.CurrentDirectory, "libffmpeg.dll");

	                var wxmediaDllVersion = GetDllVersion(dllPathWXMedia);
	                var libffmpegDllVersion = GetDllVersion(dllPathFFmpeg);

	                BehaviorStatistics.RealTimeUpdateBehaviorSimple(new Dictionary<string, string>
                    {
                        { "type", "InitRecorderError" },
                        { "error_message", e.ToString() },
                        { "wxmedia_dll_version", wxmediaDllVersion },
                        { "libffmpeg_dll_version", libffmpegDllVersion }
                    });
	                log.ErrorFormat("Dll version info, " +
		                               "WXMedia {0}; libffmpeg {1};"
		                ,
	                    wxmediaDllVersion, libffmpegDllVersion
                    );
                }
                catch (Exception)
                {
                    //读取dll版本错误时忽略
                    log.ErrorFormat("Failed to read dll version");
                }
            }

            //初始化相关配置
            InitRecConfig();

            //初始化设备状态
            InitAudioDeviceStatus();

            //初始化设备
            InitDevice();

            //测试以确保依赖的系统dll加载成功。
            try
            {
                // The config, device-status and device steps above run even when Rec.Init threw.
                // The DLL probe result here is only logged.
                var loadState = LoadLibraryTest();
                log.Info("Library load result: " + loadState);
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to load library" + e.Message);
            }
        }

        public static string GetDllVersion(string path)
        {
	        //文件不存在
	        if (!File.Exists(path)) return "file_empty";

	        var version = "0";
	        FileVersionInfo versionInfo = FileVersionInfo.GetVersionInfo(path);
	        if (string.IsNullOrEmpty(versionInfo.FileVersion))
	        {
		        version = string.Format("{0}.{1}.{2}.{3}",
			        versionInfo.FileMajorPart, versionInfo.FileMinorPart,
			        versionInfo.FileBuildPart, versionInfo.FilePrivatePart);
	        }
	        else
	        {
		        version = versionInfo.FileVersion;
	        }
	        return version;
        }

        /// <summary>
        /// 测试以确保依赖的系统dll加载成功。
        /// </summary>
        /// <returns></returns>
        public static bool LoadLibraryTest()
        {
            // Each DLL is tried in turn, and the names of any that fail are appended with a
            // trailing ';', e.g. "dsound.dll;d3d9.dll;".
            var lostFileStr = "";
            if (Kernel32.LoadLibrary("version.dll") == IntPtr.Zero)
            {
                lostFileStr += "version.dll;";
            }

            if (Kernel32.LoadLibrary("DbgHelp.dll") == IntPtr.Zero)
            {
                lostFileStr += "DbgHelp.dll;";
            }

            if (Kernel32.LoadLibrary("dsound.dll") == IntPtr.Zero)
            {
                lostFileStr += "dsound.dll;";
            }

            if (Kernel32.LoadLibrary("ddraw.dll") == IntPtr.Zero)
            {
                lostFileStr += "ddraw.dll;";
            }

            if (Kernel32.LoadLibrary("d3d9.dll") == IntPtr.Zero)
            {
                lostFileStr += "d3d9.dll;";
            }

            if (Kernel32.LoadLibrary("d3dx9_43.dll") == IntPtr.Zero)
            {
                lostFileStr += "d3dx9_43.dll;";
            }

            if (Kernel32.LoadLibrary("d3d11.dll") == IntPtr.Zero)
            {
                lostFileStr += "d3d11.dll;";
            }


            if (Kernel32.LoadLibrary("dxgi.dll") == IntPtr.Zero)
            {
                lostFileStr += "dxgi.dll;";
            }

            // Reported only when something failed; the return value is true only when every listed
            // DLL loaded.
            if (!string.IsNullOrEmpty(lostFileStr))
            {
                BehaviorStatistics.RealTimeUpdateBehaviorSimple(new Dictionary<string, string>
                {
                    { "type", "LoadLibraryError" },
                    { "missing_library", lostFileStr }
                });
                log.Info("Missing dll: " + lostFileStr);
            }
            return string.IsNullOrEmpty(lostFileStr);
        }

        /// <summary>
        /// 为摄像头设置默认属性
        /// </summary>
        public static void SetWebCamDevicesDefaultProperty()
        {
            //将360的分辨率设置为默认值
            RecWebcam.WebCamDevices.ToList().ForEach(device =>
           {
               // Devices with no properties keep their current selection.
               if (device.DeviceProperties.Length > 0)
               {
                   int index = 0;
                   for (int i = 0; i < device.DeviceProperties.Length; i++)
                   {
                       // Keeps the property whose frame width is closest to 360. A strict
                       // less-than means ties keep the earlier one. For widths 320, 640 and 352
                       // the differences are 40, 280 and 8, so index 2 wins.
                       if (Math.Abs(device.DeviceProperties[i].FrameSize.Width - 360) < Math.Abs(device.DeviceProperties[index].FrameSize.Width - 360))
                       {
                           index = i;
                       }
                   }
                   device.SelectedProperty = device.DeviceProperties[index];
               }
           });
        }

        /// <summary>
        /// 释放录制组件
        /// </summary>
        public static void UninitRecorder()
        {
            // Called outside the try, so an exception from StopMonitor reaches the caller and
            // nothing after it runs.
            RecAudio.StopMonitor();
            try
            {
                RecGame.StopMonitorGame();
                // RecGame.Uninitialize is skipped when App.IsWPS is set.
                if (!App.IsWPS)
                {
                    RecGame.Uninitialize();
                }
                Rec.Release();

                // Reset only when every release step succeeded; after a failure the model still
                // reports itself as initialized.
                IsInitialized = false;
            }
            catch (Exception e)
            {
                log.ErrorFormat("Failed to release Rec, {0}.", e.Message);
            }
        }
        
		public static void InitDevice()
        {
            // Applies the saved output GUID first and then the input GUID, each through the
            // overload below.
            InitDevice(AppSettings.RecAudioDevice,enumAudioDeviceType.Output);
            InitDevice(AppSettings.RecMicrophoneDevice, enumAudioDeviceType.Input);
        }

        public static void InitDeviceVolume()
        {
            // Monitors whatever the getters return, which is the custom device or otherwise the
            // virtual fallback, so InitDevice should run before this.
            RecAudio.StartMonitorDeviceVolume(UsingSystemSoundDevice);
            RecAudio.StartMonitorDeviceVolume(UsingMicrophoneDevice);
        }

        //初始化设备
        public static void InitDevice(string GUID,enumAudioDeviceType type)
        {
            // "default" selects the shared default device of the given type. Any other GUID is
            // looked up by type and GUID, and no match yields null, which clears the custom
            // choice.
            if (GUID.Equals("default"))
            {
                if (type == enumAudioDeviceType.Output)
                {
                    UsingSystemSoundDevice = DefaultOutputAudioDevice;
                }
                else
                {
                    UsingMicrophoneDevice = DefaultInputAudioDevice;
                }
            } else
            {
                if (type == enumAudioDeviceType.Output)
                {
                    UsingSystemSoundDevice = AudioDevices.FirstOrDefault(a => a.Type == type && GUID.Equals(a.GUID));
                    
                }
                else
                {
                    UsingMicrophoneDevice = AudioDevices.FirstOrDefault(a => a.Type == type && GUID.Equals(a.GUID));
                }
            }


        }

        /// <summary>
        /// 所支持的视频编码格式
        /// </summary>
        /// <param name="selFormat"></param>
        /// <returns></returns>
        public static string[] GetVideoCodecs(string selFormat)
        {
            // The format is lower-cased before the library is asked; null or empty gives an empty
            // array.
            return !string.IsNullOrEmpty(selFormat) ? RecVideo.GetVideoCodecs(selFormat.ToLower()) : new string[] { };
        }

        public static enumAudioInput ConvertAudioInput(string input)
        {
            // Matching is case-sensitive; any other text, including null, maps to El_None.
            switch (input)
            {
                case "System":
                    return enumAudioInput.El_System;
                case "Microphone":
                    return enumAudioInput.El_Microphone;
                case "Both":
                    return enumAudioInput.El_Both;
                default:
                    return enumAudioInput.El_None;
            }
        }

        /// <summary>
        /// 初始化相关参数
        /// </summary>
        static void InitRecConfig()
        {
            // Only empty strings are filled with the library defaults. A non-empty unknown quality
            // is left for UsingAudioQuality to correct.
            if (AppSettings.RecAudioQuality == "")
            {
                AppSettings.RecAudioQuality = RecAudio.DefaultOptions.Quality.ToString();
            }
            if (AppSettings.RecAudioInput == "")
            {
                AppSettings.RecAudioInput = RecAudio.DefaultOptions.Input.ToString();
            }
        }

        /// <summary>
        /// 初始化设备状态
        /// </summary>
        static void InitAudioDeviceStatus()
        {
            // Both flags are reset first so a re-run reflects the current device list. Null
            // entries are skipped, and the loop stops once both kinds have been seen.
            HasAudioRecordingDevice = HasAudioPlaybackDevice = false;
            foreach (var device in AudioDevices)
            {
                if (device != null)
                {
                    if (device.Type == enumAudioDeviceType.Output)
                    {
                        HasAudioPlaybackDevice = true;
                    }
                    else if (device.Type == enumAudioDeviceType.Input)
                    {
                        HasAudioRecordingDevice = true;
                    }
                }
                if (HasAudioPlaybackDevice && HasAudioRecordingDevice)
                {
                    break;
                }
            }
        }

        /// <summary>
        /// 添加一个没有比特率选择作为比特率表的第一项
        /// </summary>
        static List<int> AddZeroBitrates(int[] oldBitrates)
        {
            // A null input gives just [0].
            var newBitrates = oldBitrates == null ? new List<int>() : new List<int>(oldBitrates);
            newBitrates.Insert(0, 0);
            return newBitrates;
        }

        static void SetAutoCrashReportInfo()
        {
            var crashReportExePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrashReport.exe");
            log.Error("crashReportExe Path!" + crashReportExePath);
            // Crash info is registered only when CrashReport.exe sits in the base directory and
            // the setting allows it.
            if (File.Exists(crashReportExePath) && AppSettings.ShouldCrashReport)
            {
                try
                {
                    var attributes = (AssemblyCompanyAttribute)
                        Attribute.GetCustomAttribute(Assembly.GetExecutingAssembly(), typeof(AssemblyCompanyAttribute));
                    // If the assembly has no company attribute, attributes is null and this line
                    // throws; the catch below logs the exception.
                    Rec.SetCrashInfo(crashReportExePath, $"{ attributes.Company } { App.ProductInfo.Id.ToString() } { App.ProductInfo.Id }");
                }
                catch (Exception e)
                {
                    log.Error("set auto report error!" + e.ToString());
                }

            }
        }
    }
}
