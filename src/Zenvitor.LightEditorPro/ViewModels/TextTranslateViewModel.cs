/*
 * Translates the speech in one imported audio or video item into a second language and keeps the
 * result editable and previewable. ImportFile sets the source. ConvertCommandImpl uploads the
 * source, starts a remote translation task and loads its result; LoadVideoTranslateInfo instead
 * reopens an existing task and downloads its media. Both paths go through LoadVideoTranslateData,
 * which fills the origin list (SubtitleList) and the translation list (PreviewSubtitleList), then
 * SetPreview and SetPreviewAss render them over the player. Edits, style changes and the chosen
 * display type are sent back under TaskId, and SetDefault clears this shared state.
 */
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.RecCloud;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Helpers;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Views;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Media.Editing.SubtitleEdit;
using GalaSoft.MvvmLight.Command;
using Newtonsoft.Json;
using RecCloud.CustomControl.Dialogs;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.LightEditorPro.ViewModels
{
	/// <summary>
	/// Holds one translation task at a time. VideoTranslateData, the two subtitle lists and
	/// SegmentStyle are shared by the import, convert, edit, style and export paths.
	/// </summary>
	internal class TextTranslateViewModel : TranslateBaseViewModel
	{
		/// <summary>
		/// Set false by StyleSet while it assigns several style properties in a row, so
		/// SegmentStylePropertyChanged skips each intermediate change and a single StyleChanged
		/// runs afterwards.
		/// </summary>
		private bool canRefresh = true;

		/// <summary>
		/// Held false while LoadVideoTranslateData fills state. RaisePropertyChanged checks it, so
		/// the loaded PreviewSutitleType neither rebuilds the ASS nor is sent back to the server
		/// during loading.
		/// </summary>
		private bool canOperate = true;

		/// <summary>
		/// Progress dialog shown while LoadVideoTranslateInfo runs; it is bound to
		/// ConvertProgress.Progress, and closing it sets isCancel.
		/// </summary>
		private ProgressDialog dialog;

		/// <summary>
		/// Language codes that get the shorter text limits in GetTextLimitLength.
		/// </summary>
		private List<string> inputLangs = new List<string>
		{
			"zh",
			"tw",
			"ja"
		};

		/// <summary>
		/// Created in the constructor with a 5000 ms interval, started once the translation request
		/// is built, and stopped when ConvertCommandImpl ends. Each tick advances
		/// TranslateTipVisibIndex.
		/// </summary>
		private readonly System.Timers.Timer tipTimer;

        /// <summary>
        /// Cancels the upload and translation in progress. A new convert replaces it, and
        /// SetDefault cancels and disposes it.
        /// </summary>
        private CancellationTokenSource translateTokenSource;

        /// <summary>
        /// Cancelled, disposed and cleared by SetDefault together with translateTokenSource.
        /// </summary>
        private CancellationTokenSource exportTokenSource;

		private VideoTranslateData videoTranslateData;

		private TrackItem sourceItem;

		private TranslateInfo currentTranslate;

		/// <summary>
		/// Origin-language lines. SubtitleView wraps this exact instance, so loading and resetting
		/// clear and refill it in place instead of assigning a new list.
		/// </summary>
		private List<VoiceSubtitleInfo> subtitleList = new List<VoiceSubtitleInfo>();

		/// <summary>
		/// Translated lines, paired with SubtitleList items through OtherSubtitleInfo.
		/// </summary>
		private List<VoiceSubtitleInfo> previewSubtitleList = new List<VoiceSubtitleInfo>();

		private SegmentText segmentStyle;

		private TranslateEquity translateEquity;

		private string currentSourceLang = "";

		private string currentSourceLangName = "";

		private string sourceFilterText = "";

		private string currentTargetLang = AppSettings.TranslateTargetLang;

		private string currentTargetLangName = "";

		private string targetFilterText = "";

		/// <summary>
		/// Starts at 1.0. LoadVideoTranslateData treats 1.0 and 0.0 as "height not known yet" and
		/// skips rescaling Bottom; the real value comes from SourceSize.Height when SourceItem
		/// changes.
		/// </summary>
		private double screenHeight = 1.0;

		private OperateProgress convertProgress = new OperateProgress();

		private int operatingProgress = 0;

		private int translateTipVisibIndex = 0;

		/// <summary>
		/// 0 shows no subtitles, 1 the origin only, 2 the translation only and 3 both, as
		/// FinalPreviewSubtitleList and the SubtitleLangDisplays entries use it.
		/// </summary>
		private int previewSutitleType = 0;

		public TextTranslateView HostControl { get; set; }

		public VideoTranslateData VideoTranslateData
		{
			get
			{
				return videoTranslateData;
			}
			set
			{
				videoTranslateData = value;
				// TaskId and HasDetailTask are derived from this object, so bindings on
				// HasDetailTask are told to re-read when it changes.
				RaisePropertyChanged("HasDetailTask");
			}
		}

		/// <summary>
		/// Constant passed to every RefreshEquity call; it matches speaker_identification in the
		/// translation request.
		/// </summary>
		public int SpeakerIdentification => 2;

		public double ConvertCutDuration { get; set; }

		public string TaskId
		{
			// Prefers mp_task_id and falls back to task_id. Returns an empty string when no data
			// is loaded, so HasDetailTask is false and the server update methods do nothing.
			get
			{
				if(VideoTranslateData == null)
					return "";
				if(!string.IsNullOrEmpty(VideoTranslateData.mp_task_id))
					return VideoTranslateData.mp_task_id;
				return VideoTranslateData?.task_id ?? "";
			}
		}

		public bool HasDetailTask => !string.IsNullOrEmpty(TaskId);

		public string ApiToen => Passport.Instance.ApiToken;

        public TrackItem SourceItem
        {
            get => sourceItem;
            set => Set(ref sourceItem, value);
        }
        
		public Size SourceSize
		{
			// An audio source has no frame size, so it gets a fixed 1280x720 canvas for the still
			// image that ImportFile attaches. With no source the size is 0x0.
			get
			{
				if(SourceItem == null)
					return new Size(0, 0);
				if(SourceItem is AudioItem)
					return new Size(1280, 720);
				return new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height);
			}
		}
        
		public double Progress
		{
			// Player position in seconds. It reads 0 until a source is loaded, so ScrollToItem and
			// export resume from the start.
			get
			{
				if(PlayerVM?.PlayerServer != null && HasSource)
					return PlayerVM.PlayerServer.Progress;
				return 0;
			}
		}

        public List<TranslateInfo> TranslateInfos { get; set; }

        public TranslateInfo CurrentTranslate
        {
            get => currentTranslate;
            set => Set(ref currentTranslate, value);
        }
        
		public ObservableCollection<TranslateLangInfo> SourceLangs { get; set; } = new ObservableCollection<TranslateLangInfo>();

		public ObservableCollection<TranslateLangInfo> TargetLangs { get; set; } = new ObservableCollection<TranslateLangInfo>();
        
		public ICollectionView SubtitleView { get; set; }

        public List<VoiceSubtitleInfo> SubtitleList
        {
            get => subtitleList;
            set => Set(ref subtitleList, value);
        }
        
        public List<VoiceSubtitleInfo> PreviewSubtitleList
        {
            get => previewSubtitleList;
            set => Set(ref previewSubtitleList, value);
        }
        
		public SegmentText SegmentStyle
		{
			get => segmentStyle;
			// Moves the PropertyChanged subscription from the old style to the new one. Without
			// the unsubscribe, edits to a replaced style would still rebuild the ASS.
			set
			{
				if(segmentStyle != null)
					segmentStyle.PropertyChanged -= SegmentStylePropertyChanged;
                Set(ref segmentStyle, value);
				if(segmentStyle != null)
					segmentStyle.PropertyChanged += SegmentStylePropertyChanged;
			}
		}
        
		/// <summary>
		/// True when no translation is loaded or the background is hidden. When CurrentTranslate is
		/// set, SegmentStyle must be non-null.
		/// </summary>
		public bool IsSingleBackgroud => CurrentTranslate == null || !SegmentStyle.BackgroundDataStyle.ShowBackground;

		public List<SubtitleStyle> SubtitleStyles { get; set; }

		public ObservableCollection<SubtitleLangDisplay> SubtitleLangDisplays { get; set; } = new ObservableCollection<SubtitleLangDisplay>();

		/// <summary>
		/// Last target language chosen while no subtitles were loaded. SwitchCancel writes it back
		/// to settings, and SetDefault restores CurrentTargetLang from it.
		/// </summary>
		public string FrontTargetLang { get; set; } = AppSettings.TranslateTargetLang;

		public string CurrentSourceLang
		{
			get => currentSourceLang;
			set => Set(ref currentSourceLang, value);
		}

		public string CurrentSourceLangName
		{
			get => currentSourceLangName;
			set => Set(ref currentSourceLangName, value);
		}

		public string SourceFilterText
		{
			get => sourceFilterText;
			set => Set(ref sourceFilterText, value);
		}

		public ICollectionView SourceLangsView { get; set; }

		public string CurrentTargetLang
		{
			get => currentTargetLang;
			set => Set(ref currentTargetLang, value);
		}

		public string CurrentTargetLangName
		{
			get => currentTargetLangName;
			set => Set(ref currentTargetLangName, value);
		}

		public string TargetFilterText
		{
			get => targetFilterText;
			set => Set(ref targetFilterText, value);
		}

		public ICollectionView TargetLangsView { get; set; }

		public double ScreenHeight
		{
			get => screenHeight;
			set => Set(ref screenHeight, value);
		}

		public OperateProgress ConvertProgress
		{
			get => convertProgress;
			set => Set(ref convertProgress, value);
		}

		public int OperatingProgress
		{
			get => operatingProgress;
			set => Set(ref operatingProgress, value);
		}

		public bool HasSubtitle => CurrentTranslate?.SubtitleList?.Count > 0;

		public int PreviewSutitleType
		{
			get => previewSutitleType;
			set
			{
                Set(ref previewSutitleType, value);
				RaisePropertyChanged("ShowSubtitle");
			}
		}

		public bool ShowSubtitle => PreviewSutitleType != 0;

		public List<VoiceSubtitleInfo> FinalPreviewSubtitleList
		{
			// Returns the live lists, not copies. Reading it with type 1 or 3 also sets IsDouble
			// on every SubtitleList item, so choosing 3 then 1 switches the same items back to
			// single lines. Values outside 0 to 3 fall back to the translation list.
			get
			{
				switch(PreviewSutitleType)
				{
					case 0:
						return new List<VoiceSubtitleInfo>();
					case 1:
						SubtitleList.ForEach(o => o.IsDouble = false);
						return SubtitleList;
					case 2:
						return PreviewSubtitleList;
					case 3:
						SubtitleList.ForEach(o => o.IsDouble = true);
						return SubtitleList;
					default:
						return PreviewSubtitleList;
				}
			}
		}

		public TranslateEquity TranslateEquity
		{
			get => translateEquity;
			set => Set(ref translateEquity, value);
		}

		public int TranslateTipVisibIndex
		{
			get => translateTipVisibIndex;
			set => Set(ref translateTipVisibIndex, value);
		}

		public override string OutPutFilePath => "";

		public AsyncRelayCommand ConvertCommand { get; private set; }

		public ICommand StyleSetCommand { get; private set; }

		public ICommand PlayCommand { get; private set; }

		public ICommand EditCommand { get; private set; }

		public RelayCommand<object> TranslateSingleSubtitleCommand { get; private set; }

		public RelayCommand FindReplaceCommand { get; private set; }

		/// <summary>
		/// Sets up sorted and filtered views and the commands, hooks player and login events, and
		/// starts loading languages. RefreshAllInfo is async void, so the constructor returns
		/// before the language lists are filled. The tip timer is only created here, not started.
		/// </summary>
		public TextTranslateViewModel()
		{
			ShowResetBtn = false;
			TranslateEquity = new TranslateEquity();
			CurrentTranslate = new TranslateInfo();
			TranslateInfos = new List<TranslateInfo>();
			SubtitleStyles = new List<SubtitleStyle>();
			SubtitleView = CollectionViewSource.GetDefaultView(SubtitleList);
			// Lines are shown in ascending BeginTime order whatever order the server returns.
			SubtitleView.SortDescriptions.Add(new SortDescription
			{
				PropertyName = "BeginTime",
				Direction = ListSortDirection.Ascending
			});
            SourceLangsView = CollectionViewSource.GetDefaultView(SourceLangs);
            // A blank or whitespace-only filter shows every language; otherwise titles are matched
            // case-insensitively, so "eng" finds "English".
            SourceLangsView.Filter = o => SourceFilterText.Trim() == "" || (o as TranslateLangInfo).Title.Contains(SourceFilterText, StringComparison.OrdinalIgnoreCase);
            TargetLangsView = CollectionViewSource.GetDefaultView(TargetLangs);
            TargetLangsView.Filter = o => TargetFilterText.Trim() == "" || (o as TranslateLangInfo).Title.Contains(TargetFilterText, StringComparison.OrdinalIgnoreCase);
            ConvertCommand = new AsyncRelayCommand(() => ConvertCommandImpl());
			StyleSetCommand = new RelayCommand<object>(param => StyleSetCommandImpl(param));
			PlayCommand = new RelayCommand<object>(param => PlayCommandImpl(param));
			EditCommand = new RelayCommand<object>(param => EditCommandImpl(param));
			TranslateSingleSubtitleCommand = new RelayCommand<object>(async param => await TranslateSingleSubtitleCommandImpl(param));
			FindReplaceCommand = new RelayCommand(() => FindReplaceCommandImpl());
			PlayerVM.ServerPropertyChanged = serverPropertyChanged;
			RefreshAllInfo();
			LoadSubtitleStyle();
			Passport.Instance.OnPassportLoginedStatusChanged += Instance_OnPassportLoginedStatusChanged;
			tipTimer = new System.Timers.Timer();
			tipTimer.Interval = 5000;
			tipTimer.Elapsed += TipTimer_Elapsed;
		}

		/// <summary>
		/// textType 0 gives the maximum input length and any other value the tip length. For
		/// example, "ja" with 0 gives 50 and "en" with 1 gives 25.
		/// </summary>
		public int GetTextLimitLength(string langName, int textType)
		{
			if(inputLangs.Contains(langName))
			{
				return textType == 0 ? 50 : 12;
			}
			return textType == 0 ? 150 : 25;
		}

		private void TipTimer_Elapsed(object sender, ElapsedEventArgs e)
		{
			// Cycles through 0, 1, 2, 3 and then wraps: from 3 the next value 4 becomes 0.
			int tipIndex = TranslateTipVisibIndex + 1;
			TranslateTipVisibIndex = tipIndex > 3 ? 0 : tipIndex;
		}

		private void Instance_OnPassportLoginedStatusChanged(Passport sender, EventArgs e)
		{
			// Refreshes the equity and clears loaded data only when the main view's current
			// function is a VideoTranslateViewModel; the language choices are kept.
			if(ViewModelLocator.Instance.Main.CurrentFunction is VideoTranslateViewModel)
			{
				TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
				SetDefault(false);
			}
		}

		public async override Task ImportFile(List<TrackItem> videoItems)
		{
			// The base import runs first; only the first item becomes the source and any others
			// are ignored. An empty list returns without changes.
			await base.ImportFile(videoItems);
			TrackItem firstItem = videoItems.FirstOrDefault();
			if(firstItem == null)
			{
				return;
			}
			ImportFile(firstItem);
		}

		public bool ImportFile(TrackItem firstItem, bool setDefault = true)
		{
			// Clip_duration is divided by 1,000,000 to get seconds. A clip of 3 h 1 min is 10860
			// s, which is over the 10800 s (3 h) cap and is rejected; the 3 is passed into the tip
			// text.
			double duration = firstItem.InnerClipTime.Clip_duration * 1.0 / 1000.0 / 1000.0;
			if(duration > 10800)
			{
				fileLoad?.Close();
				ConvertFailDialog.ShowDialog(string.Format(LangEx.Get("ImportFail2Tip"), 3), "", LangEx.Get("OK"));
				return false;
			}
			// A source without an audio stream has nothing to translate, so it is rejected before
			// any state changes.
			if(firstItem.Task.AudioCount == 0)
			{
				fileLoad?.Close();
				ConvertFailDialog.ShowDialog(LangEx.Get("ImportNotAudioFailTip"), "", LangEx.Get("OK"));
				return false;
			}
			// LoadVideoTranslateInfo passes false so that the task data it has just loaded is not
			// cleared.
			if(setDefault)
			{
				SetDefault(false);
			}
			FilePath = firstItem.DescriptionBase.FullPath;
			SourceItem = firstItem;
			// Audio gets a still image clipped to the audio's length, so preview and export have a
			// video track to render subtitles on.
			if(SourceItem is AudioItem)
			{
				string path = Path.Combine(App.RootDir, "PlayData\\AudioPlayImage.png");
				DescriptionVideo descriptionVideo = new DescriptionVideo(path);
				ImageItem = new VideoImageItem(descriptionVideo);
				ImageItem.SetClipTime(0.0, SourceItem.DescriptionBase.DurationValue.TotalMilliseconds);
			}
			RaisePropertyChanged("HasSubtitle");
			HasSource = true;
			SetPreview(false, 0.0);
			return true;
		}

		/// <summary>
		/// Checks points, uploads the source, starts the translation and then fetches the full
		/// result by mp_task_id. Cancellation and errors both end at the shared cleanup after the
		/// catch, which always runs because the catch does not rethrow.
		/// </summary>
		private async Task ConvertCommandImpl()
		{
			try
			{
				bool canConvert = await EquityLimit(0, SourceItem.DescriptionBase.DurationValue.TotalSeconds);
				if(!canConvert)
				{
					return;
				}
				// -1 is outside the 0 to 3 range the tip timer cycles through. The index is set to
				// 0 only once the upload has succeeded and the translation starts.
				TranslateTipVisibIndex = -1;
				// Starting a new conversion cancels the previous one before its token source is
				// replaced.
				if(translateTokenSource != null)
				{
					translateTokenSource.Cancel();
					translateTokenSource.Dispose();
					translateTokenSource = null;
				}
				translateTokenSource = new CancellationTokenSource();
				CancellationToken token = translateTokenSource.Token;
				ConvertProgress.IsOperating = true;
				ConvertProgress.Progress = 0;
				ConvertProgress.Content = LangEx.Get("FileUploading");
				Title = Path.GetFileName(FilePath);
				await InitUploadFile(FilePath, delegate(RecCloudUploader r, ProgressArgs p)
				{
					// The callback runs during the upload. On cancellation it stops the uploader
					// and throws, which ends up in the cancellation branch of the catch.
					if(token.IsCancellationRequested)
					{
						r.CancelUpload();
						token.ThrowIfCancellationRequested();
					}
					else
					{
						ConvertProgress.Progress = p.ProgressPercentage;
					}
				});
				if((int)StatueCode == -14)
				{
					ConvertProgress.IsOperating = false;
					UploadFailed(ReturnState, VipInfo.RecCloudAccountInfo);
				}
				else if(string.IsNullOrEmpty(uniqid))
				{
					log.Info("Upload file failed, uniqid is null");
					ConvertProgress.IsOperating = false;
				}
				else
				{
					// The progress bar is reused for the translation stage, so it restarts at 0
					// after the upload.
					ConvertProgress.Progress = 0;
					ConvertProgress.Content = LangEx.Get("SubtitleTranslating");
					var requestData = new
					{
						from_lang = CurrentSourceLang,
						industry_type = 2,
						mixing = 1,
						to_lang = CurrentTargetLang,
						uniqids_str = uniqid,
						digital_human_id = "",
						progress_speed = 100,
						speaker_identification = 2,
						subtitle_style = VideoTranslateServer.SourceParam
					};
					TranslateTipVisibIndex = 0;
					tipTimer.Start();
					VideoTranslateData translateInfo = await VideoTranslateServer.StartTranslate(requestData, ApiToen, delegate(int p)
					{
						ConvertProgress.Progress = p;
					}, token);
					if(translateInfo != null)
					{
						// StartTranslate's result is used only for its mp_task_id; the subtitles
						// and styles come from this second request.
						VideoTranslateData videoTranslateData = await VideoTranslateServer.GetVideoTranslateResult(translateInfo.mp_task_id, ApiToen);
						LoadVideoTranslateData(videoTranslateData);
						TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
						ViewModelLocator.Instance.Main.AccountInfoVM.RefreshPoint();
						SubtitleView?.Refresh();
						double progress = 0.0;
						VoiceSubtitleInfo firstItem = SubtitleList.FirstOrDefault();
						if(firstItem != null)
						{
							// Start playback at the first line. For example, BeginTime 2000 ms
							// with an interval of 500 ms gives 2.5 s.
							progress = (firstItem.BeginTime + AppSettings.PlayInterval) / 1000.0;
						}
						SetPreview(false, progress);
						SetPreviewAss();
						RaisePropertyChanged("HasSubtitle");
					}
				}
			}
			catch(Exception ex)
			{
				object exception = ex;
				// Cancellation closes the progress quietly. Other errors are logged and shown in a
				// dialog.
				if(exception is TaskCanceledException || exception is OperationCanceledException)
				{
					ConvertProgress.IsOperating = false;
					tipTimer.Stop();
				}
				else
				{
					log.Error("An error occurred in VideoTranslate:", ex);
					string message = LangEx.Get("ConvertFail2");
					WebServerException verifyException = ex as WebServerException;
					if(verifyException != null)
					{
						BehaviorStatistics.RealTimeSetDataNew(ex.Data);
						// Server error codes choose the message: -10 and -11 map to one message,
						// and HTTP-style 4xx/5xx codes and -1 to another. Any other code keeps the
						// generic ConvertFail2 text.
						string errorCode = verifyException.ErrorCode;
						var msg = errorCode;
						if(msg == "-10" || msg == "-11")
						{
							message = LangEx.Get("ConvertFail4");
						}
						if(msg == "400" || msg == "500" || msg == "502" || msg == "503" || msg == "504" || msg == "-1")
						{
							message = LangEx.Get("ConvertFail5");
						}
					}
					ConvertFailDialog.ShowDialog(message, "", LangEx.Get("OK"));
				}
			}
			ConvertProgress.IsOperating = false;
			tipTimer.Stop();
		}

		private void StyleSetCommandImpl(object obj)
		{
			if(!(obj is SubtitleStyle subtitleStyle))
			{
				return;
			}
			StyleSet(subtitleStyle);
		}

		private void PlayCommandImpl(object obj)
		{
			if((SubtitleInfo)obj is SubtitleInfo subtitleInfo)
			{
				// Seeks to the line's start plus PlayInterval, converted from milliseconds to
				// seconds.
				double progress = (subtitleInfo.BeginTime + AppSettings.PlayInterval) / 1000.0;
				SeekTo(progress);
			}
		}

		private void EditCommandImpl(object obj)
		{
			// Expects the TextBox of a row whose DataContext is a SubtitleInfo. It pauses, seeks
			// to the line, makes only that line and its paired translation editable, then puts the
			// caret at the end of the text.
			PlayerVM?.Pause();
			TextBox editTextBox = obj as TextBox;
			SubtitleInfo sourceSubtitleInfo = (SubtitleInfo)editTextBox.DataContext;
			PlayCommand?.Execute(sourceSubtitleInfo);
			SetEditState(sourceSubtitleInfo);
			if(sourceSubtitleInfo.OtherSubtitleInfo != null)
			{
				SetPreviewEditState(sourceSubtitleInfo.OtherSubtitleInfo);
			}
			editTextBox.Focus();
			editTextBox.CaretIndex = editTextBox.Text.Length;
		}

		private void FindReplaceCommandImpl()
		{
			PlayerVM?.Pause();
			FindAndReplaceHelper.Show(this, CurrentTranslate);
		}

		private async Task TranslateSingleSubtitleCommandImpl(object obj)
		{
			if(obj is VoiceSubtitleInfo subtitleInfo)
			{
				await TranslateSingleSubtitle(subtitleInfo);
			}
		}

		/// <summary>
		/// Translates one origin line on the server and writes the result into its paired
		/// translation line. An empty origin text clears the translation without calling the
		/// server. The translation list is uploaded only when the text actually changed.
		/// </summary>
		public async Task TranslateSingleSubtitle(VoiceSubtitleInfo subtitleInfo)
		{
			try
			{
				// Lines without a paired translation are skipped; DealWithSubtitles sets the
				// pairing.
				if(subtitleInfo != null && subtitleInfo.OtherSubtitleInfo != null)
				{
					string frontTargetText = subtitleInfo.OtherSubtitleInfo.Text;
					string sourceText = subtitleInfo.Text;
					if(string.IsNullOrEmpty(sourceText))
					{
						subtitleInfo.OtherSubtitleInfo.Text = "";
					}
					else
					{
						subtitleInfo.IsTranslating = true;
						TranslateResultData info = await VideoTranslateServer.TranslateSingleSubtitle(TaskId, sourceText, ApiToen);
						subtitleInfo.OtherSubtitleInfo.Text = info.result;
						subtitleInfo.IsTranslating = false;
						TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
					}
					if(frontTargetText != subtitleInfo.OtherSubtitleInfo.Text)
					{
						UpdateSubtitleToServer(1);
					}
				}
			}
			catch(Exception ex)
			{
				// IsTranslating is cleared again so the row does not stay in its busy state after
				// a failure. The error is logged, not shown.
				if(subtitleInfo != null)
				{
					subtitleInfo.IsTranslating = false;
				}
				object exception = ex;
				if(exception is WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(ex.Data);
				}
				log.Error("TranslateSingleSubtitle error", ex);
			}
		}

		/// <summary>
		/// Reopens a finished task. It fetches the result, loads the subtitles, downloads the media
		/// into the temp folder, checks it, imports it and renders the preview. The progress moves
		/// 0, 5, 27, then 27 to 77 for the download, 77 to 92 for the check, then 95 and 100.
		/// </summary>
		public async override Task<bool> LoadVideoTranslateInfo(string taskId)
		{
			try
			{
				ConvertProgress.Progress = 0;
				dialog = new ProgressDialog();
				dialog.SetBinding(ProgressDialog.ProgressProperty, new Binding("ConvertProgress.Progress")
				{
					Source = this
				});
				dialog.Text = LangEx.Get("FileLoading");
				dialog.Closed += delegate
				{
					isCancel = true;
				};
				dialog.Show();
				VideoTranslateData translateInfo = await VideoTranslateServer.GetVideoTranslateResult(taskId, ApiToen);
				if(translateInfo == null)
				{
					dialog.Close();
					return false;
				}
				ConvertProgress.Progress = 5;
				// A result without a media URL or translated subtitles, or whose URL path has no
				// file name, goes to the failure dialog.
				if(string.IsNullOrEmpty(translateInfo.vod_url) || translateInfo.translation_subtitles == null)
				{
					throw new InvalidOperationException("");
				}
				string videoUrl = translateInfo.vod_url;
				string videoName = Path.GetFileName(new Uri(videoUrl).LocalPath);
				if(string.IsNullOrEmpty(videoName))
				{
					throw new InvalidOperationException("");
				}
				LoadVideoTranslateData(translateInfo);
				TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
				SubtitleView?.Refresh();
				ConvertProgress.Progress = 27;
				string dir = Path.Combine(App.TempDir, "VideoTranslate");
				if(!Directory.Exists(dir))
				{
					Directory.CreateDirectory(dir);
				}
				string filePath = Path.Combine(dir, videoName);
				// An earlier download with the same file name is reused, so the download step is
				// skipped.
				if(!File.Exists(filePath))
				{
					bool isSuccess = await VideoTranslateHelper.Download(videoUrl, filePath, delegate(int p)
					{
                        // The download reports through a callback, and this sets the bound
                        // progress through the UI dispatcher. For example, a download at 50 gives
                        // 27 + 25 = 52.
                        System.Windows.Application.Current.Dispatcher.Invoke(() => ConvertProgress.Progress = (int)(27.0 + p * 0.5));
					});
					if(!isSuccess)
					{
						ConvertProgress.IsOperating = false;
						throw new InvalidOperationException("DownFileFaile");
					}
				}
				ConvertProgress.Progress = 77;
				await VideoTranslateHelper.StartWithProgress(delegate
				{
					ConvertTask convertTask = new ConvertTask(filePath);
					ConvertTask.CheckInputMedia(convertTask);
				}, delegate(int p)
				{
					// For example, a check at 100 gives 77 + 15 = 92.
					ConvertProgress.Progress = (int)(77.0 + p * 0.15);
				}, 500.0);
				ConvertProgress.Progress = 92;
				DescriptionVideo descriptionVideo = new DescriptionVideo(filePath);
				// Any media type other than video is imported as audio.
				TrackItem trackItem = ((descriptionVideo.MediaType == MediaType.Video) ? new VideoItem(descriptionVideo) : new AudioItem(descriptionVideo));
				ImportFile(trackItem, setDefault: false);
				// The style was read before the video gave its height (ScreenHeight), so Bottom is
				// set now from the service's percentage of it.
				SegmentStyle.Bottom = Math.Round(VideoTranslateData.subtitle_styles.vertical_position / 100.0 * ScreenHeight, 2);
				ConvertProgress.Progress = 95;
				double progress = 0.0;
				VoiceSubtitleInfo firstItem = SubtitleList.FirstOrDefault();
				if(firstItem != null)
				{
					progress = (firstItem.BeginTime + AppSettings.PlayInterval) / 1000.0;
				}
				SetPreview(false, progress);
				SetPreviewAss();
				RaisePropertyChanged("HasSubtitle");
				ConvertProgress.Progress = 100;
				dialog.Close();
				return true;
			}
			catch(Exception ex)
			{
				dialog.Close();
				object exception = ex;
				if(exception is WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(ex.Data);
				}
				log.Error("ClickRecordItemCommandImpl error", ex);
				ConvertFailDialog.ShowDialog(LangEx.Get("Failed"), "", LangEx.Get("OK"));
				// Only a failed download resets the view; other failures leave the loaded
				// subtitles in place.
				if(ex.Message == "DownFileFaile")
				{
					SetDefault(false);
				}
				return false;
			}
		}

		/// <summary>
		/// Rebuilds all state from one task result. TranslateInfos ends with the origin at index 0
		/// and the translation at index 1, which ExportCommandImpl relies on. Unmatched origin
		/// lines are dropped, length limits are set per language, and languages, style and display
		/// choices are filled in. A null argument changes nothing.
		/// </summary>
		public void LoadVideoTranslateData(VideoTranslateData videoTranslateData)
		{
			if(videoTranslateData != null)
			{
				canOperate = false;
				VideoTranslateData = videoTranslateData;
				TranslateInfos.Clear();
				TranslateInfo originTranslateInfo = new TranslateInfo();
				originTranslateInfo.Lang = videoTranslateData.origin_lang;
				originTranslateInfo.SubtitleList = VideoTranslateHelper.toSubtitleInfos(VideoTranslateHelper.ToSubtitles(videoTranslateData.origin_subtitles));
				TranslateInfos.Add(originTranslateInfo);
				CurrentTranslate = originTranslateInfo;
				CurrentTranslate.IsDouble = true;
				TranslateInfo targetTranslateInfo = new TranslateInfo();
				targetTranslateInfo.Lang = videoTranslateData.translation_lang;
				targetTranslateInfo.SubtitleList = VideoTranslateHelper.toSubtitleInfos(VideoTranslateHelper.ToSubtitles(videoTranslateData.translation_subtitles));
				TranslateInfos.Add(targetTranslateInfo);
				// Pairs the lines by timing before the display lists are built from them.
				DealWithSubtitles(originTranslateInfo, targetTranslateInfo);
				SubtitleList.Clear();
				SubtitleList.AddRange(VideoTranslateHelper.toVoiceSubtitleInfos(CurrentTranslate?.SubtitleList));
				PreviewSubtitleList.Clear();
				PreviewSubtitleList.AddRange(VideoTranslateHelper.toVoiceSubtitleInfos(targetTranslateInfo?.SubtitleList));
				originTranslateInfo.SubtitleList.ForEach(delegate(SubtitleInfo o)
				{
					VoiceSubtitleInfo voiceSubtitleInfo = o as VoiceSubtitleInfo;
                    voiceSubtitleInfo.MaxInputLength = GetTextLimitLength(originTranslateInfo.Lang, 0);
                    voiceSubtitleInfo.MaxTipInputLength = GetTextLimitLength(originTranslateInfo.Lang, 1);
				});
				targetTranslateInfo.SubtitleList.ForEach(delegate(SubtitleInfo o)
				{
					VoiceSubtitleInfo voiceSubtitleInfo = o as VoiceSubtitleInfo;
                    voiceSubtitleInfo.MaxInputLength = GetTextLimitLength(targetTranslateInfo.Lang, 0);
                    voiceSubtitleInfo.MaxTipInputLength = GetTextLimitLength(targetTranslateInfo.Lang, 1);
				});
				CurrentSourceLang = (videoTranslateData.origin_lang ?? "");
				string translateLang = videoTranslateData.translation_lang;
				// When the code is unchanged, Set would not notify, so the event is raised
				// directly to recompute CurrentTargetLangName.
				if(translateLang == CurrentTargetLang)
				{
					RaisePropertyChanged("CurrentTargetLang");
				}
				else
				{
					CurrentTargetLang = translateLang;
				}
				SegmentStyle = VideoTranslateHelper.SegmentStyle(videoTranslateData.subtitle_styles);
				// Bottom is rescaled only when ScreenHeight is neither the default 1.0 nor 0.0.
				// Example: a stored Bottom of 10 with ScreenHeight 720 becomes 72.
				if(ScreenHeight != 1.0 && ScreenHeight != 0.0)
				{
					SegmentStyle.Bottom = Math.Round(SegmentStyle.Bottom / 100.0 * ScreenHeight, 2);
				}
				// The names feed the four display options: translation (2), origin (1), both (3)
				// and none (0).
				string originLangName = LangHelper.GetConvertName(originTranslateInfo.Lang);
				string targetLangName = LangHelper.GetConvertName(targetTranslateInfo.Lang);
				SubtitleLangDisplays.Clear();
				SubtitleLangDisplays.Add(new SubtitleLangDisplay
				{
					Type = 2,
					LangDisplay = LangEx.Get("TargetSubtitle") + "(" + targetLangName + ")"
				});
				SubtitleLangDisplays.Add(new SubtitleLangDisplay
				{
					Type = 1,
					LangDisplay = LangEx.Get("OriginSubtitle") + "(" + originLangName + ")"
				});
				SubtitleLangDisplays.Add(new SubtitleLangDisplay
				{
					Type = 3,
					LangDisplay = LangEx.Get("DoubleSubtitle2") + "(" + originLangName + "+" + targetLangName + ")"
				});
				SubtitleLangDisplays.Add(new SubtitleLangDisplay
				{
					Type = 0,
					LangDisplay = LangEx.Get("NotShowSubtitle")
				});
				// The explicit raise still runs while canOperate is false, so the loaded type is
				// shown without rebuilding the ASS or sending it back to the server.
				PreviewSutitleType = videoTranslateData.subtitle_type;
				RaisePropertyChanged("PreviewSutitleType");
				canOperate = true;
			}
		}

		private void serverPropertyChanged(string propertyName)
		{
			switch(propertyName)
			{
				// Keeps the subtitle list scrolled to the line under the playhead while the player
				// moves.
				case "Progress":
					ScrollToItem(Progress);
					break;
			}
		}

		public void ScrollToItem(double progress)
		{
			if(HostControl != null)
			{
				HostControl.ScrollToItem(progress);
			}
		}

		public void SetEditState(SubtitleInfo subtitleInfo)
		{
			// Allows only one editable origin line at a time; passing null just makes every line
			// read-only.
			SubtitleList.Where(o => o.CanInput).ToList().ForEach(o => o.CanInput = false);
			if(subtitleInfo != null)
			{
				subtitleInfo.CanInput = true;
			}
		}

		public void SetPreviewEditState(SubtitleInfo subtitleInfo)
		{
			// Passing null also rebuilds the preview ASS without size measuring, so finished edits
			// show up.
			PreviewSubtitleList.Where(o => o.CanInput).ToList().ForEach(o => o.CanInput = false);
			if(subtitleInfo != null)
			{
				subtitleInfo.CanInput = true;
			}
			else
			{
				SetPreviewAss(calculateSize: false);
			}
		}

		private void StyleChanged(bool judgeCalculateSize = true)
		{
			// With true, sizes are recalculated only if per-line backgrounds are on and some
			// non-empty line has no measured width or height. With false, SetCacheAss() always
			// recalculates, because its default is true.
			if(judgeCalculateSize)
			{
				bool calculateFirst = false;
				if(!IsSingleBackgroud && SubtitleList.Any(o => (o.AssWidth <= 0.0 || o.AssHeight <= 0.0) && o.FinalText != ""))
				{
					calculateFirst = true;
				}
				SetCacheAss(calculateSize: calculateFirst);
			}
			else
			{
				SetCacheAss();
			}
		}

		private void SegmentStylePropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// Ignored during StyleSet's batch, before a source is loaded, and while the style has
			// no font.
			if(!canRefresh || SourceItem == null || SegmentStyle.FontFamily == null)
			{
				return;
			}
			// Bottom and TextSpace changes redraw only the selected line and are not sent to the
			// server. Other named changes redraw every line and upload the style; a null event
			// only redraws.
			if(e == null || (e.PropertyName != "Bottom" && e.PropertyName != "TextSpace"))
			{
				if(e != null)
				{
					switch(e.PropertyName)
					{
						case "Foreground":
						case "TextOpacity":
						case "Alignment":
						case "IsBold":
						case "IsItalic":
						case "IsUnderline":
						case "ShowBackground":
						case "BackgroundOpacity":
							StyleChanged();
							break;
						default:
							SetCacheAss();
							break;
					}
					UpdateSubtitleStyleToServer();
				}
				else
				{
					SetCacheAss();
				}
			}
			else
			{
				VoiceSubtitleInfo voiceSubtitleInfo = SubtitleList.FirstOrDefault(o => o.IsSelected);
				if(voiceSubtitleInfo != null)
				{
					SetCacheAss(voiceSubtitleInfo);
				}
			}
		}

		/// <summary>
		/// Runs extra work after the base notification for a few properties.
		/// </summary>
		public async override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
		{
			base.RaisePropertyChanged(propertyName);
			switch(propertyName)
			{
				case "PreviewSutitleType":
                    if(!canOperate)
                        break;
                    if(PreviewSutitleType == 0)
                    {
                        AssCommon.SetEmptyAss();
                    }
                    else
                    {
                        SetPreviewAss();
                    }
                    UpdateSubtitleLangDisplayToServer(TaskId, PreviewSutitleType, ApiToen);
					break;
				case "SourceItem":
					if(SourceItem == null)
						break;
					ScreenHeight = SourceSize.Height;
					break;
				case "CurrentSourceLang":
					// Recomputes the shown language name; an unknown code gives an empty name.
					CurrentSourceLangName = SourceLangs.FirstOrDefault(((TranslateLangInfo o) => o.Code == CurrentSourceLang))?.Title ?? "";
					break;
				case "CurrentTargetLang":
					CurrentTargetLangName = TargetLangs.FirstOrDefault(((TranslateLangInfo o) => o.Code == CurrentTargetLang))?.Title ?? "";
					// FrontTargetLang follows the target language only while no subtitles are
					// loaded.
					if(HasSubtitle)
						break;
					FrontTargetLang = CurrentTargetLang;
					break;
				case "SourceFilterText":
					SourceLangsView.Refresh();
					// Re-raised so the name is looked up again after filtering.
					RaisePropertyChanged("CurrentSourceLang");
					break;
				case "TargetFilterText":
					TargetLangsView.Refresh();
					RaisePropertyChanged("CurrentTargetLangName");
					break;
			}
		}

		/// <summary>
		/// An origin line is paired with the first translation line that has exactly the same begin
		/// and end time. For example, origin 0 to 2000 pairs with target 0 to 2000, but origin 2000
		/// to 4000 is dropped if the target has 2000 to 3900. Translation lines without a match
		/// stay.
		/// </summary>
		public void DealWithSubtitles(TranslateInfo origin, TranslateInfo target)
		{
			if(origin == null || target == null || origin.SubtitleList.Count == 0 || target.SubtitleList.Count == 0)
			{
				return;
			}
			List<SubtitleInfo> originList = origin.SubtitleList;
			List<SubtitleInfo> targetList = target.SubtitleList;
			List<SubtitleInfo> delSubtitleInfos = new List<SubtitleInfo>();
			originList.ForEach(delegate(SubtitleInfo item)
			{
				item.IsDouble = false;
				SubtitleInfo subtitleInfo = targetList.FirstOrDefault(o => o.BeginTime == item.BeginTime && o.EndTime == item.EndTime);
				if(subtitleInfo != null)
				{
					item.OtherSubtitleInfo = targetList.FirstOrDefault(o => o.BeginTime == item.BeginTime && o.EndTime == item.EndTime);
				}
				else
				{
					delSubtitleInfos.Add(item);
				}
			});
			// Removals are collected first and done after the loop, because removing inside
			// ForEach would change the list being enumerated.
			delSubtitleInfos.ForEach(delegate(SubtitleInfo item)
			{
				origin.SubtitleList.Remove(item);
			});
		}

		public async Task RefreshTranslateLangs()
		{
			try
			{
				// Language titles come in the app's UI language.
				List<TranslateLangInfo> list = await VideoTranslateServer.GetVideoTranslateLangs(Zenvitor.CommUtilities.Native.Lang.GetLangCode(AppSettings.Language), ApiToen);
				if(list != null && list.Count > 0)
				{
					SourceLangs.Clear();
					TargetLangs.Clear();
					// The source list gets a leading entry with an empty code, the value that
					// SetDefault and a new task use for the source language.
					SourceLangs.Add(new TranslateLangInfo
					{
						Code = "",
						Title = LangEx.Get("convertSource")
					});
					list.ForEach(delegate(TranslateLangInfo item)
					{
						SourceLangs.Add(item);
                        TargetLangs.Add(item);
					});
				}
				// The target code is checked against SourceLangs, which holds the same entries
				// plus the empty one. An unknown code falls back to "en".
				if(!SourceLangs.Any(o => o.Code == CurrentTargetLang))
				{
					CurrentTargetLang = "en";
				}
				CurrentSourceLangName = SourceLangs.FirstOrDefault(((TranslateLangInfo o) => o.Code == CurrentSourceLang))?.Title ?? "";
				CurrentTargetLangName = TargetLangs.FirstOrDefault(((TranslateLangInfo o) => o.Code == CurrentTargetLang))?.Title ?? "";
			}
			catch(Exception ex)
			{
				// Only web server errors are logged; other errors are ignored.
				if(ex is WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(ex.Data);
					log.Error("GetVideoTranslateLangs error", ex);
				}
			}
		}

		public async void RefreshAllInfo()
		{
			await RefreshTranslateLangs();
		}

		public void LoadSubtitleStyle()
		{
			// Loads every JSON style in the folder, sorted by Order, each with a thumbnail scaled
			// to height 50.
			string dir = Path.Combine(App.RootDir, "SubtitleStyle");
			SubtitleStyles = (from file in Directory.EnumerateFiles(dir, "*.json", SearchOption.TopDirectoryOnly)
				select JsonExtension.JsonFromString<SubtitleStyle>(File.ReadAllText(file), null, DefaultValueHandling.Ignore)).OrderBy(o => o.Order).ToList();
			SubtitleStyles.ForEach(delegate(SubtitleStyle style)
			{
				style.PicSource = ImageHelper.GetBitmapImageWithHeight(Path.Combine(dir, style.Thumbnail), 50);
			});
		}

		public void StyleSet(SubtitleStyle subtitleStyle)
		{
			canRefresh = false;
			// Stroke visibility is read before the preset is applied. If it changes,
			// StyleChanged(false) forces a full size recalculation; otherwise sizes are
			// recalculated only if a line lacks one.
			bool showStroke = SegmentStyle.StrokeDataStyle.ShowStroke;
			SegmentStyle.TextOpacity = 1.0;
			SegmentStyle.Foreground = new SolidColorBrush(subtitleStyle.SolidColor);
			SegmentStyle.BackgroundDataStyle.SetPropertyValue(subtitleStyle.BackgroundStyle);
			SegmentStyle.ShadowDataStyle.SetPropertyValue(subtitleStyle.ShadowStyle);
			SegmentStyle.StrokeDataStyle.SetPropertyValue(subtitleStyle.StrokeStyle);
            SegmentStyle.SecondStrokeDataStyle.SetPropertyValue(subtitleStyle.SecondStrokeStyle);
			canRefresh = true;
			StyleChanged(showStroke == SegmentStyle.StrokeDataStyle.ShowStroke);
			UpdateSubtitleStyleToServer();
		}

		/// <summary>
		/// Returns Fail when points are short or no retry task id comes back, and Exception when a
		/// call throws.
		/// </summary>
		public async override Task<TaskState> RetryTranslate(TranslateRecord record)
		{
			try
			{
				bool canConvert = await EquityLimit(0, record.Duration);
				if(!canConvert)
				{
					return TaskState.Fail;
				}
				string retryTaskid = await VideoTranslateServer.CreateTranslateRetryTask(record.TaskId, ApiToen);
				if(!string.IsNullOrEmpty(retryTaskid))
				{
					return TaskState.Success;
				}
				return TaskState.Fail;
			}
			catch(Exception ex)
			{
				if(ex is RecCloud.WebServer.Exceptions.WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(ex.Data);
				}
				log.Error("RetryTranslateCommandImpl error", ex);
				return TaskState.Exception;
			}
		}

		public override void RecordEnter()
		{
			// The preview is emptied only if a source was showing, then all state is reset.
			if(HasSource)
			{
				EditeOperate.Instance.PreviewEmpty();
			}
			SetDefault();
			HasSource = false;
		}

		public override void NewProject()
		{
			base.NewProject();
			HasSource = false;
			SetDefault();
		}

		/// <summary>
		/// Type 0 uploads the origin list and any other value the translation list. Times are cast
		/// to int, so 1234.7 ms is sent as 1234. Nothing is sent before a task exists. The call's
		/// result is not awaited.
		/// </summary>
		public void UpdateSubtitleToServer(int type)
		{
			try
			{
				if(!string.IsNullOrEmpty(TaskId))
				{
					List<VoiceSubtitleInfo> subtitleInfos = ((type != 0) ? PreviewSubtitleList : SubtitleList);
					var subtitles = subtitleInfos.Select(item => new
					{
						start_time = (int)item.BeginTime,
						end_time = (int)item.EndTime,
						text = item.Text,
						speaker = ""
					}).ToList();
					var param = new
					{
						subtitles,
						type
					};
					VideoTranslateServer.UpdateSubtitlesToServer(TaskId, param, ApiToen);
				}
			}
			catch(Exception e)
			{
				if(e is RecCloud.WebServer.Exceptions.WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(e.Data);
					log.Error("UpdateSubtitleToServer error", e);
				}
			}
		}

		public void UpdateSubtitleStyleToServer()
		{
			try
			{
				if(!string.IsNullOrEmpty(TaskId))
				{
					var param = new
					{
						task_id = TaskId,
						style = VideoTranslateHelper.ToSubtitleStylePara(SegmentStyle, ScreenHeight)
					};
					VideoTranslateServer.UpdateSubtitleStyleToServer(TaskId, param, ApiToen);
				}
			}
			catch(Exception e)
			{
				if(e is RecCloud.WebServer.Exceptions.WebServerException)
				{
					BehaviorStatistics.RealTimeSetDataNew(e.Data);
					log.Error("UpdateSubtitleStyleToServer error", e);
				}
			}
		}

		/// <summary>
		/// Type 0 checks whether a translation of the given seconds can run; type 2 returns
		/// CanSingleTranslate, and other types return true. The user is asked to log in first, and
		/// the result is false if that still fails.
		/// </summary>
		public async Task<bool> EquityLimit(int type, double seconds = 0.0)
		{
			if(!VipInfo.IsLogin)
			{
				Passport.Instance.ShowLoginWindow();
			}
			if(VipInfo.IsLogin)
			{
				await VipInfo.RefreshActiveInfo();
			}
			else
			{
				return false;
			}
            // Spendable points are permanent plus bonus; with no account data they are 0.
            int reccloudPoints = VipInfo.RecCloudAccountInfo?.Points != null ? (VipInfo.RecCloudAccountInfo.Points.Permanent + VipInfo.RecCloudAccountInfo.Points.Bonus) : 0;
            await TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
			if(type == 0)
			{
				ConvertCutDuration = 0;
				// A free trial that covers the whole duration is enough.
				if(TranslateEquity.ShowTranslateTip && TranslateEquity.EquityData.translation_equity.limit_duration >= seconds)
				{
					return true;
				}
				int price = TranslateEquity.EquityData.translation_equity.price;
				double trialTime = TranslateEquity.EquityData.translation_equity.limit_duration;
				// Integer division happens before multiplying. For example, 250 points at price
				// 100 gives 2 * 60 = 120 s, not 150.
				double maxSeconds = reccloudPoints / price * 60;
				if(maxSeconds >= seconds)
				{
					return true;
				}
				string convertTip = "";
				int closeType = 0;
				string cancelBtnName = "";
				if(TranslateEquity.ShowTranslateTip)
				{
					convertTip = string.Format(LangEx.Get("PointsLack3Tip"), trialTime / 60.0);
					// The estimate rounds up to whole minutes. For example, 130 s at price 100
					// gives 3 * 100 = 300 points.
					convertTip = convertTip + "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60.0) * (double)price);
					convertTip = convertTip + "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
					cancelBtnName = string.Format(LangEx.Get("TrialTimeTip"), trialTime / 60.0);
				}
				else
				{
					convertTip = LangEx.Get("PointsLack2Tip");
					convertTip = convertTip + "\n\n" + string.Format(LangEx.Get("EstimatedDeduction"), Math.Ceiling(seconds / 60.0) * (double)price);
					convertTip = convertTip + "\n" + string.Format(LangEx.Get("Remaining2Points"), reccloudPoints) + "\n";
					cancelBtnName = LangEx.Get("Cancel");
				}
				MessageDialogHelper.ShowCancel("", convertTip, LangEx.Get("Buy"), cancelBtnName, delegate
				{
					closeType = 1;
					return VipInfo.DoPurchase("AI");
				}, delegate
				{
					closeType = 2;
					return true;
				});
				// closeType is read right after ShowCancel returns, so it holds whichever button
				// callback ran, or 0 when neither did. Cancel during a trial returns true with
				// ConvertCutDuration set to the trial length.
				switch(closeType)
				{
					case 1:
						await VipInfo.RefreshActiveInfo();
						return false;
					case 2:
						if(TranslateEquity.ShowTranslateTip)
						{
							ConvertCutDuration = trialTime;
							return true;
						}
						ConvertCutDuration = 0.0;
						return false;
					default:
						return false;
				}
			}
			switch(type)
			{
				case 1:
					break;
				case 2:
					return TranslateEquity.CanSingleTranslate;
				case 3:
					return true;
			}
			return true;
		}

		protected override async Task<bool> ExportCommandImpl()
		{
			if((bool)PlayerVM?.PlayerServer?.Playing)
			{
				PlayerVM?.Pause();
			}
			// TranslateInfos[0] is the origin and [1] the translation, as set by
			// LoadVideoTranslateData. The last argument is 2 for audio sources and 0 for video.
			TranslateExportPara exportPara = AITranslateExportHelper.Show(
                TranslateInfos[0], 
                TranslateInfos[1], 
                false, 
                (SourceItem is AudioItem) ? 2 : 0);
			if(exportPara == null)
			{
				return false;
			}
			double frontProress = Progress;
			if(!(await base.ExportCommandImpl()))
			{
				return false;
			}
			IsUpload = false;
			string ExportType = exportPara.FileFormat;
			// The file name is the task title plus the current time, for example
			// "title-20240101-120000.mp4".
			string outPath = Path.Combine(OutputDir, VideoTranslateData?.title + "-" + DateTime.Now.ToString("yyyyMMdd-HHmmss") + "." + ExportType);
            if (string.IsNullOrEmpty(outPath))
                return false;
            switch (ExportType)
            {
                case "mp4":
                    // For mp4 the display type is switched to the chosen subtitle type, or 0
                    // without subtitles, for the render and then restored. Each switch goes
                    // through RaisePropertyChanged, which also sends the type to the server when
                    // canOperate is true.
                    int frontPreviewSutitleType = PreviewSutitleType;
                    PreviewSutitleType = exportPara.IsWithSubtitle ? exportPara.VideoSubtitleType : 0;
                    SetPreviewAss();
                    if (SourceItem is VideoItem)
                    {
                        Export(new List<VideoItem>
                        {
                            SourceItem as VideoItem
                        }, new Size(SourceItem.DescriptionBase.Width, SourceItem.DescriptionBase.Height), outPath, Localization.Localization.Get("TextTranslation"), VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), null);
                    }
                    else
                    {
                        Export(new List<VideoTrackBaseItem>
                        {
                            ImageItem
                        }, SourceSize, outPath, Localization.Localization.Get("TextTranslation"), VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), new List<AudioItem>
                        {
                            SourceItem as AudioItem
                        });
                    }
                    PreviewSutitleType = frontPreviewSutitleType;
                    SetPreviewAss();
                    break;
                case "srt":
                case "txt":
                    // Text formats reuse FinalPreviewSubtitleList, so the chosen type selects
                    // origin, translation or both.
                    PreviewSutitleType = exportPara.SubtitleType;
                    ExportText(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), outPath, Localization.Localization.Get("Aisubtitles"));
                    break;
            }
            // Preview is restored at the position it had before the export dialog.
            SetPreview(false, frontProress);
			SeekTo(frontProress);
			return true;
		}

		public void SetPreview(bool playing, double progress)
		{
            // A video source, or any source without subtitles, plays directly. Audio with
            // subtitles is previewed as the still image plus the audio track.
            if (SourceItem is VideoItem || !HasSubtitle)
            {
                PlayerService.Preview(SourceItem, playing, progress, 1);
            }
            else
            {
                EditeOperate.Instance.Preview(new List<VideoTrackBaseItem>
                {
                    ImageItem
                }, new List<AudioItem>
                {
                    SourceItem as AudioItem
                }, SourceSize, playing, progress);
            }
            // For audio, a second seek to progress + 0.1 s is scheduled on the UI thread about 500
            // ms later.
            if (SourceItem is AudioItem)
            {
                Task.Run(() =>
                {
                    Thread.Sleep(500);
                    Application.Current.Dispatcher.BeginInvoke(new Action(() =>
                    {
                        SeekTo(progress + 0.1);
                    }));
                });
            }
		}

		public void SetPreview()
        {
            bool? playing = PlayerVM?.PlayerServer?.Playing;
            SetPreview(playing ?? false, Progress);
		}

        /// <summary>
        /// Draws all lines for the current display type, or clears the ASS when subtitles are
        /// hidden.
        /// </summary>
        public void SetPreviewAss(bool calculateSize = true)
        {
            if (!ShowSubtitle)
            {
                AssCommon.SetEmptyAss();
            }
            else
            {
                AssCommon.segmentStyle = null;
                AssCommon.segmentStyle = SegmentStyle;
                AssCommon.SetPreviewAss(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), SourceSize, IsSingleBackgroud, calculateSize);
            }
        }

        public void SetCacheAss(bool calculateSize = true)
        {
            if (!ShowSubtitle)
            {
                AssCommon.SetEmptyAss();
            }
            else
            {
                AssCommon.segmentStyle = null;
                AssCommon.segmentStyle = SegmentStyle;
                AssCommon.SetPreviewAss(VideoTranslateHelper.toSubtitleInfos(FinalPreviewSubtitleList), SourceSize, IsSingleBackgroud, calculateSize);
            }
        }
        
		/// <summary>
		/// Redraws a single line as the current display type shows it; nothing happens when the
		/// helper finds no matching preview line.
		/// </summary>
		public void SetCacheAss(SubtitleInfo sourceSubtitleInfo)
		{
			if(!ShowSubtitle)
			{
				AssCommon.SetEmptyAss();
				return;
			}
			SubtitleInfo info = VideoTranslateHelper.GetPreviewInfo(sourceSubtitleInfo, PreviewSutitleType);
			if(info == null)
			{
				return;
			}
			AssCommon.segmentStyle = null;
			AssCommon.segmentStyle = SegmentStyle;
			AssCommon.SetCacheAss(info, SourceSize, IsSingleBackgroud);
		}

		public override void SwitchCancel()
		{
			base.SwitchCancel();
			// Writes the remembered target language back to settings and resets the loaded data,
			// keeping the language choices.
			AppSettings.TranslateTargetLang = FrontTargetLang;
			SetDefault(setVoiceDefalt: false);
		}

		public override void EnterIntoFunction()
		{
			base.EnterIntoFunction();
			TranslateEquity.RefreshEquity(TaskId ?? "", SpeakerIdentification);
			SetDefault();
			// The language lists are reloaded only if either one is still empty.
			if(TargetLangs.Count == 0 || SourceLangs.Count == 0)
			{
				RefreshAllInfo();
			}
		}

		public override void ExecuteFunction(string para, object obj = null)
		{
			switch(para)
			{
				case "ScrollToItem":
					// Seeks to the given seconds; null seeks to 0.
					SeekTo(Convert.ToDouble(obj ?? 0));
					break;
				case "SetPreviewAssAndUpdate":
					SetPreviewAss();
					// Both lists are pushed, since the caller may have edited origin and
					// translation lines.
					UpdateSubtitleToServer(0);
					UpdateSubtitleToServer(1);
					break;
			}
		}

		/// <summary>
		/// Cancels work in progress, clears the lists in place so SubtitleView keeps its source,
		/// and empties the ASS. With true, it also sets CurrentTranslate to null, clears the source
		/// language and restores the target language from FrontTargetLang.
		/// </summary>
		public void SetDefault(bool setVoiceDefalt = true)
		{
			if (translateTokenSource != null)
			{
                translateTokenSource.Cancel();
                translateTokenSource.Dispose();
                translateTokenSource = null;
			}
			if (exportTokenSource != null)
			{
                exportTokenSource.Cancel();
                exportTokenSource.Dispose();
                exportTokenSource = null;
			}
			CurrentTranslate = new TranslateInfo();
			VideoTranslateData = null;
			SubtitleList.Clear();
			PreviewSubtitleList.Clear();
			AssCommon.SetEmptyAss();
			TranslateInfos.Clear();
			RaisePropertyChanged("HasSubtitle");
			SubtitleView.Refresh();
			canOperate = true;
			ConvertProgress.IsOperating = false;
			if(setVoiceDefalt)
			{
				CurrentTranslate = null;
				CurrentSourceLang = "";
				CurrentTargetLang = FrontTargetLang;
			}
		}
	}
}
