/*
 * Drives the crop-and-rotate screen for one imported video. The view binds to the crop, ratio,
 * angle and flip properties here, and each change passes through the RaisePropertyChanged override
 * or a command handler into RefreshPlaySize and SetPreview. While cropping, the source item is
 * reset to its full frame and played directly. While rotating, the crop, angle and flips are
 * written onto the item and previewed through EditeOperate at PreviewSize. Exports write the same
 * parameters onto SourceItem with SetPara(true) before handing it to the shared Export. ImportFile
 * must run first, since most methods read SourceItem and SourceSize.
 */
using Zenvitor.Infrastructure.Extension;
using Zenvitor.Media.Editing;
using Zenvitor.Media.Editing.Model;
using Microsoft.WindowsAPICodePack.Dialogs;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using Zenvitor.LightEditorPro.Views;
using GalaSoft.MvvmLight.Command;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing.Extension;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.UI.Prompts;
using Size = System.Windows.Size;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class VideoClipViewModel : VideoOperateViewModel
    {
        /// <summary>
        /// Set from outside this class; SetZoomRatio reads its player's actual size and does
        /// nothing while it is null.
        /// </summary>
        public VideoClipView HostControl { get; set; }
        private VideoItem sourceItem;
        public VideoItem SourceItem
        {
            get { return sourceItem; }
            set { Set("SourceItem", ref sourceItem, value); }
        }

        private Size sourceSize = new Size(0, 0);
        public Size SourceSize
        {
            get
            {
                return sourceSize;
            }
            set
            {
                Set("SourceSize", ref sourceSize, value);
                // Every assignment also resets VideoRect to the full frame at the origin; for
                // example, a 1920x1080 source gives Rect(0, 0, 1920, 1080).
                VideoRect = new Rect(0, 0, value.Width, value.Height);
            }
        }

        /// <summary>
        /// True selects crop mode and false selects rotate/flip mode. The value decides whether
        /// SetPreview plays the raw source or the transformed output, and whether PlaySize follows
        /// SourceSize or PreviewSize.
        /// </summary>
        private bool isCroping = true;
        public bool IsCroping
        {
            get
            {
                return isCroping;
            }
            set
            {
                Set("IsCroping", ref isCroping, value);
            }
        }

        private double scalingRatio = 1;
        public double ScalingRatio
        {
            get
            {
                return scalingRatio;
            }
            set
            {
                Set("ScalingRatio", ref scalingRatio, value);
            }
        }

        /// <summary>
        /// True whenever a fixed ratio is selected; SetCutRatio sets it and copies it into IsLock.
        /// </summary>
        private bool isSameScale = false;
        public bool IsSameScale
        {
            get
            {
                return isSameScale;
            }
            set
            {
                Set("IsSameScale", ref isSameScale, value);
            }
        }

        private CropRatio currentRatio=CropRatio.Free;
        public CropRatio CurrentRatio
        {
            get
            {
                return currentRatio;
            }
            set
            {
                Set("CurrentRatio", ref currentRatio, value);
            }
        }

        private List<CropRatio> cropRatios;
        public List<CropRatio> CropRatios
        {
            get
            {
                return cropRatios;
            }
            set
            {
                Set("CropRatios", ref cropRatios, value);
            }
        }

        private double cropWidth = 0;
        public double CropWidth
        {
            get
            {
                return cropWidth;
            }
            set
            {
                Set("CropWidth", ref cropWidth, value);
            }
        }

        private double cropHeight = 0;
        public double CropHeight
        {
            get
            {
                return cropHeight;
            }
            set
            {
                Set("CropHeight", ref cropHeight, value);
            }
        }

        private Rect videoRect = new Rect(0,0,0,0);
        public Rect VideoRect
        {
            get
            {
                return videoRect;
            }
            set
            {
                Set("VideoRect", ref videoRect, value);
            }
        }

        /// <summary>
        /// Current crop rectangle in source pixels; each change rounds its size into CropWidth and
        /// CropHeight. The methods here assign InitCropRect, never this property.
        /// </summary>
        private Rect cropRect= new Rect(0, 0, 0, 0);
        public Rect CropRect
        {
            get
            {
                return cropRect;
            }
            set
            {
                Set("CropRect", ref cropRect, value);
            }
        }

        /// <summary>
        /// Requested crop rectangle produced by SetDefault, SetCutRatio and the crop value setters;
        /// the RaisePropertyChanged override takes no action for it.
        /// </summary>
        private Rect initCropRect = new Rect(0, 0, 0, 0);
        public Rect InitCropRect
        {
            get
            {
                return initCropRect;
            }
            set
            {
                Set("InitCropRect", ref initCropRect, value);
            }
        }

        /// <summary>
        /// Holds the proportions that SetLockCropValue keeps while IsLock is set; the 400x100 start
        /// value is replaced whenever SetCutRatio runs with a source.
        /// </summary>
        private Size lockSize = new Size(400, 100);
        public Size LockSize
        {
            get
            {
                return lockSize;
            }
            set
            {
                Set("LockSize", ref lockSize, value);
            }
        }

        private bool isLock = false;
        public bool IsLock
        {
            get
            {
                return isLock;
            }
            set
            {
                Set("IsLock", ref isLock, value);
            }
        }

        /// <summary>
        /// Rotation in degrees. The rotate command keeps it between -270 and 270, because C# %
        /// keeps the sign of the left operand.
        /// </summary>
        private int playAngle = 0;
        public int PlayAngle
        {
            get
            {
                return playAngle;
            }
            set
            {
                Set("PlayAngle", ref playAngle, value);
            }
        }

        private bool isHorizontalFlip = false;
        public bool IsHorizontalFlip
        {
            get
            {
                return isHorizontalFlip;
            }
            set
            {
                Set("IsHorizontalFlip", ref isHorizontalFlip, value);
            }
        }

        private bool isVerticalFlip = false;
        public bool IsVerticalFlip
        {
            get
            {
                return isVerticalFlip;
            }
            set
            {
                Set("IsVerticalFlip", ref isVerticalFlip, value);
            }
        }

        private bool isChoosingExportFile = false;
        public bool IsChoosingExportFile
        {
            get
            {
                return isChoosingExportFile;
            }
            set
            {
                Set("IsChoosingExportFile", ref isChoosingExportFile, value);
            }
        }

        /// <summary>
        /// Output frame size. In Free mode the crop size is swapped at odd quarter turns, so an
        /// 800x450 crop at 90 or -90 gives 450x800; any fixed ratio returns the full SourceSize.
        /// </summary>
        public Size PreviewSize
        {
            get
            {
                if (CurrentRatio == CropRatio.Free)
                {
                   return PlayAngle % 180 == 0 ? new Size(CropRect.Width, CropRect.Height) : new Size(CropRect.Height, CropRect.Width);
                }
                else
                {
                    return SourceSize;
                }
            }
        }

        private Size playSize = new Size(0, 0);
        public Size PlaySize
        {
            get
            {
                return playSize;
            }
            set
            {
                Set("PlaySize", ref playSize, value);
            }
        }

        /// <summary>
        /// Reports 0 until HasSource is set, which ImportFile does only after its first preview.
        /// </summary>
        public double Progress
        {
            get
            {
                if (PlayerVM?.PlayerServer != null && HasSource)
                {
                    return PlayerVM.PlayerServer.Progress;
                }

                return 0;
            }
        }

        #region Commands

        public ICommand PlayAngleCommand { get; private set; }
        public ICommand HorizontalFlipCommand { get; private set; }
        public ICommand VerticalFlipCommand { get; private set; }
        public ICommand FunctionSelectCommand { get; private set; }
        #endregion

        public VideoClipViewModel()
        {
            CropRatios = new List<CropRatio>()
            {
                CropRatio.Original,
                CropRatio.S16_9,
                CropRatio.S9_16,
                CropRatio.S1_1,
                CropRatio.Free
            };

            PlayAngleCommand = new RelayCommand<object>((param) => PlayAngleCommandImpl(param));
            HorizontalFlipCommand = new RelayCommand<object>((param) => HorizontalFlipCommandImpl(param));
            VerticalFlipCommand = new RelayCommand<object>((param) => VerticalFlipCommandImpl(param));
            FunctionSelectCommand = new RelayCommand<object>((param) => FunctionSelectCommandImpl(param));
        }

        /// <summary>
        /// Property setters notify through this override, so dependent state follows them. A ratio
        /// change recomputes the crop and the play size, a CropRect change rounds its size (853.6
        /// becomes 854), and a mode switch refreshes the play size and the preview.
        /// </summary>
        public override void RaisePropertyChanged([CallerMemberName] string propertyName = null)
        {
            base.RaisePropertyChanged(propertyName);

            switch (propertyName)
            {
                case "CurrentRatio":
                    SetCutRatio();
                    RefreshPlaySize();
                    WpsBehaviorHelper.VideotoolsPageButton("click", "main", "scale");
                    break;
                case "CropRect":
                    CropWidth = Math.Round(CropRect.Width, 0);
                    CropHeight = Math.Round(CropRect.Height, 0);
                    break;
                case "InitCropRect":
                    
                    break;
                case "IsCroping":
                    RefreshPlaySize();
                    SetPreview();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Resets only the state of the active mode, crop settings when cropping and angle plus
        /// flips when rotating, then refreshes the preview if a video is loaded.
        /// </summary>
        protected override void DefaultCommandImpl(object obj)
        {
            base.DefaultCommandImpl(obj);

            SetDefault(IsCroping);

            if (HasSource)
            {
                SetPreview();
            }
        }

        /// <summary>
        /// The crop branch puts the crop back to the full source frame and selects Free; when that
        /// changes the ratio, the override also reruns SetCutRatio and RefreshPlaySize. The other
        /// branch clears the rotation and both flips.
        /// </summary>
        public void SetDefault(bool isCrop)
        {
            if (isCrop)
            {
                InitCropRect = CropRect;
                InitCropRect = new Rect(0, 0, SourceSize.Width, SourceSize.Height);
                CurrentRatio = CropRatio.Free;
            }
            else
            {
                PlayAngle = 0;
                IsHorizontalFlip = false;
                IsVerticalFlip = false;
            }
        }

        /// <summary>
        /// Local export: pauses playback, checks the output folder against the source path, writes
        /// the current crop, angle and flips onto SourceItem, and exports it at PreviewSize under a
        /// name stamped with the local time as yyyyMMdd-HHmmss.
        /// </summary>
        protected override async Task<bool> ExportCommandImpl()
        {
            IsChoosingExportFile = false;

            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "export");

            exportStr = "";
            // Playing is read through null-conditional operators; a missing player or server
            // counts as not playing.
            var playing = PlayerVM?.PlayerServer?.Playing;
            if (playing == true)
            {
                PlayerVM?.Pause();
            }

            // A false result from SetOutputDir ends the export before any item parameters are
            // changed.
            if (!SetOutputDir(FilePath))
            {
                return false;
            }

            IsUpload = false;
            PlayerService.SetPlaying(1);

            // Records the chosen ratio name, angle and flips; for example, a 16:9 ratio at 90
            // degrees with only a horizontal flip gives "S16_9_90_True_False".
            exportStr = $"{CurrentRatio}_{PlayAngle}_{IsHorizontalFlip}_{IsVerticalFlip}";
            // The parameters must be on SourceItem before Export reads it; the later SetPreview
            // puts the item back into the state the current mode expects.
            SetPara(true);

            string outPath = Path.Combine(OutputDir, $"{Path.GetFileNameWithoutExtension(FilePath)}-{Localization.Localization.Get("VideoCropRotate")}-{System.DateTime.Now.ToString("yyyyMMdd-HHmmss")}.mp4");

            #region 输出文件
            // An empty result from SetOutputFilePath cancels the export.
            outPath = SetOutputFilePath(outPath);
            if (string.IsNullOrEmpty(outPath))
                return false;
            #endregion

            Export(new List<VideoItem>() { SourceItem }, PreviewSize, outPath, Localization.Localization.Get("VideoCrop"));
            SetPreview();

            return true;
        }

        /// <summary>
        /// Cloud variant: the base check runs first and may stop the export. The file goes to
        /// OutputCloudDir without the SetOutputFilePath step, and IsUpload is set to true.
        /// </summary>
        protected override async Task<bool> ExportCloudCommandImpl(object obj)
        {
            IsChoosingExportFile = false;

            if (!await base.ExportCloudCommandImpl(obj))
            {
                return false;
            }

            IsUpload = true;

            SetPara(true);
            string outPath = Path.Combine(OutputCloudDir, $"{Path.GetFileNameWithoutExtension(FilePath)}-{Localization.Localization.Get("VideoCropRotate")}-{System.DateTime.Now.ToString("yyyyMMdd-HHmmss")}.mp4");
            Export(new List<VideoItem>() { SourceItem }, PreviewSize, outPath, Localization.Localization.Get("VideoCrop"));
            SetPreview();

            return true;
        }

        /// <summary>
        /// Only the first track item is used, and only when it is a VideoItem; any other first item
        /// leaves the view model without a source.
        /// </summary>
        public override async Task ImportFile(List<TrackItem> videoItems)
        {
            await base.ImportFile(videoItems);

            if (!(videoItems.FirstOrDefault() is VideoItem firstItem))
            {
                return;
            }

            FilePath = firstItem.DescriptionBase.FullPath;
            CurrentRatio = CropRatio.Free;

            // Zeroing SourceSize first makes the next assignment differ from the stored value,
            // even when the new video has the same dimensions, so Set sees a change.
            SourceSize = new Size(0, 0);
            // The field is written directly so that the IsCroping handler, which refreshes and
            // previews, does not run before SourceItem is assigned.
            isCroping = true;

            SourceItem = firstItem;
            SourceSize = new Size(firstItem.DescriptionBase.Width, firstItem.DescriptionBase.Height);

            // Play size is computed from the new SourceSize; then both mode states are reset so
            // that nothing carries over from a previous file.
            RefreshPlaySize();
            SetDefault(true);
            SetDefault(false);

            SetZoomRatio();

            SetPreview(false, 0);
            // Set only after the first preview, so DefaultCommandImpl and Progress treat the view
            // model as empty until the import completes.
            HasSource = true;
        }

        /// <summary>
        /// Accepts 90 or -90 from the command parameter; any other value leaves the angle alone but
        /// still refreshes. Starting from 0, four -90 steps give -90, -180, -270 and then 0 again.
        /// </summary>
        private void PlayAngleCommandImpl(object obj)
        {
            int param = Convert.ToInt32(obj);

            if (param == 90)
            {
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "clockwise");
                PlayAngle = (PlayAngle + 90) % 360;
            }
            else if (param == -90)
            {
                WpsBehaviorHelper.VideotoolsPageButton("click", "main", "anticlockwise");
                PlayAngle = (PlayAngle - 90) % 360;
            }

            // Rotation changes the orientation of PreviewSize, so the play size is refreshed
            // before the preview.
            RefreshPlaySize();
            SetPreview();
        }

        private void HorizontalFlipCommandImpl(object obj)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "horizontal");

            IsHorizontalFlip = !IsHorizontalFlip;
            SetPreview();
        }

        private void VerticalFlipCommandImpl(object obj)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "vertical");

            IsVerticalFlip = !IsVerticalFlip;
            SetPreview();
        }

        /// <summary>
        /// Switches between "Crop" and "Rotate" modes; any other non-empty string keeps the current
        /// mode but is still reported.
        /// </summary>
        private void FunctionSelectCommandImpl(object obj)
        {
            string param = obj.ToString();

            if (string.IsNullOrEmpty(param))
            {
                return;
            }

            switch (param)
            {
                case "Crop":
                    IsCroping = true;
                    // Entering crop mode with a rotation or flip applied shows a notice, because
                    // the crop preview plays the source with those transforms reset by
                    // SetPara(false).
                    if (IsHorizontalFlip || IsVerticalFlip || (PlayAngle % 360 != 0))
                    {
                        LoadToast(Localization.Localization.Get("LoadToastTip"));
                    }
                    break;
                case "Rotate":
                    IsCroping = false;
                    break;
            }

            WpsBehaviorHelper.VideotoolsPageButton("click", "main", IsCroping ? "crop" : "rotate");
        }

        /// <summary>
        /// Fits the source into the host player by taking the smaller axis ratio; an 800x600 player
        /// with a 1920x1080 source gives min(0.417, 0.556) = 0.417.
        /// </summary>
        public void SetZoomRatio()
        {
            if (SourceItem != null && HostControl != null)
            {
                ScalingRatio = Math.Min(HostControl.HostPlayer.ActualWidth / SourceSize.Width, HostControl.HostPlayer.ActualHeight / SourceSize.Height);
            }
        }

        /// <summary>
        /// Turns the selected ratio into a crop. Fixed ratios take an outSize from Scale against
        /// the video size and a rectangle centred on the frame. Free keeps the current crop size
        /// and leaves InitCropRect untouched.
        /// </summary>
        public void SetCutRatio()
        {
            if (SourceItem != null)
            {
                Size videoSize = new Size(SourceSize.Width, SourceSize.Height);
                Size cutSize = new Size(CropRect.Width, CropRect.Height);
                Size outSize = new Size(0, 0);

                switch (CurrentRatio)
                {
                    case CropRatio.Original:
                        outSize = videoSize.Scale(videoSize);
                        break;
                    case CropRatio.S16_9:
                        outSize = new Size(16, 9).Scale(videoSize);
                        break;
                    case CropRatio.S9_16:
                        outSize = new Size(9, 16).Scale(videoSize);
                        break;
                    case CropRatio.S1_1:
                        outSize = new Size(1, 1).Scale(videoSize);
                        break;
                    case CropRatio.Free:
                        outSize = cutSize;
                        break;
                    default:
                        break;
                }

                // Every fixed ratio locks the proportions; Free unlocks them.
                IsSameScale = CurrentRatio == CropRatio.Free ? false : true;

                if (CurrentRatio != CropRatio.Free)
                {
                    InitCropRect = CropRect;
                    // Centring halves the spare space on each axis, rounded to one decimal; an
                    // outSize of 1080x1080 on a 1920x1080 source starts at (420, 0).
                    InitCropRect = new Rect(Math.Round((videoSize.Width - outSize.Width) / 2, 1), Math.Round((videoSize.Height - outSize.Height) / 2, 1), outSize.Width, outSize.Height);
                }

                IsLock = IsSameScale;
                // LockSize holds the fixed-ratio crop size, or the current crop size in Free mode,
                // and SetLockCropValue uses its proportions.
                LockSize = new Size(outSize.Width, outSize.Height);
            }

        }

        /// <summary>
        /// Applies a typed width or height. With the lock on, it defers to SetLockCropValue;
        /// otherwise the value is capped at the video dimension and the rectangle is shifted back
        /// inside the frame.
        /// </summary>
        public void SetCropValue(string type, double value)
        {
            WpsBehaviorHelper.VideotoolsPageButton("click", "main", "size");

            if (IsLock)
            {
                SetLockCropValue(type, value);
            }
            else
            {
                Size videoSize = new Size(SourceSize.Width, SourceSize.Height);
                Rect cropRect = CropRect;
                double cropX = cropRect.Left, cropY = cropRect.Top, cropWidth = cropRect.Width, cropHeight = cropRect.Height;
                if (type == "width")
                {
                    if (value < videoSize.Width)
                    {
                        cropWidth = value;
                        // A crop that would run past the right edge is moved left; a width of 1000
                        // with left 1200 on a 1920-wide video moves X to 920.
                        if ((value + cropRect.Left) > videoSize.Width)
                        {
                            cropX = videoSize.Width - value;
                        }
                    }
                    else
                    {
                        // A value at or above the full width selects the whole width, starting
                        // from X = 0.
                        cropWidth = videoSize.Width;
                        cropX = 0;
                    }
                }
                else if (type == "height")
                {
                    if (value < videoSize.Height)
                    {
                        cropHeight = value;
                        if ((value + cropRect.Top) > videoSize.Height)
                        {
                            cropY = videoSize.Height - value;
                        }
                    }
                    else
                    {
                        cropHeight = videoSize.Height;
                        cropY = 0;
                    }
                }

                // Type strings other than "width" or "height" leave the size unchanged, and the
                // clamps below still keep the origin non-negative.
                if (cropX < 0)
                {
                    cropX = 0;
                }

                if (cropY < 0)
                {
                    cropY = 0;
                }

                InitCropRect = new Rect(cropX, cropY, cropWidth, cropHeight);
            }
        }

        /// <summary>
        /// Keeps the LockSize proportions while applying a typed side. tmpSize is the lock ratio at
        /// full video width, run through Scale against the video size, and the requested size is
        /// run through Scale against tmpSize. The smaller of that result and the typed value wins,
        /// and the other side follows from LockSize; with LockSize 16x9, a width of 800 gives a
        /// height of 450.
        /// </summary>
        public void SetLockCropValue(string type, double value)
        {
            Size videoSize = new Size(SourceSize.Width, SourceSize.Height);
            Size tmpSize = new Size(videoSize.Width,LockSize.Height * videoSize.Width / LockSize.Width).Scale(videoSize);
            Rect cropRect = CropRect;
            double cropX = cropRect.Left, cropY = cropRect.Top, cropWidth = cropRect.Width, cropHeight = cropRect.Height;
            if (type == "width")
            {
                var copySize = new Size(value, LockSize.Height * value / LockSize.Width).Scale(tmpSize);
                if (copySize.Width < value)
                {
                    cropWidth =copySize.Width;
                }
                else
                {
                    cropWidth = value;
                }
                cropHeight = LockSize.Height * cropWidth / LockSize.Width;
            }
            else if (type == "height")
            {
                var copySize = new Size(LockSize.Width * value / LockSize.Height, value).Scale(tmpSize);
                if (copySize.Height < value)
                {
                    cropHeight = copySize.Height;
                }
                else
                {
                    cropHeight = value;
                }
                cropWidth = LockSize.Width * cropHeight / LockSize.Height;
            }

            // The rectangle is shifted left or up when the new size would cross the right or
            // bottom edge of the video.
            if ((cropWidth + cropRect.Left) > videoSize.Width)
            {
                cropX = videoSize.Width - cropWidth;
            }

            if ((cropHeight + cropRect.Top) > videoSize.Height)
            {
                cropY = videoSize.Height - cropHeight;
            }

            InitCropRect = new Rect(cropX, cropY, cropWidth, cropHeight);
            // CropWidth and CropHeight are announced even when unchanged, so bound displays
            // re-read them after a locked edit.
            RaisePropertyChanged("CropWidth");
            RaisePropertyChanged("CropHeight");
        }

        /// <summary>
        /// Writes the edit onto SourceItem. True copies CropRect, PlayAngle and the flips into its
        /// crop, angle and RotateFlip; false resets it to the full frame with no rotation or flip.
        /// It does nothing without a source.
        /// </summary>
        public void SetPara(bool isIncludePara)
        {
            if (SourceItem == null)
            {
                return;
            }

            if (isIncludePara)
            {
                SourceItem.CropRect = CropRect;
                SourceItem.Angle = PlayAngle;
                RotateFlipType rotateFlipType = RotateFlipType.RotateNoneFlipNone;
                if (IsHorizontalFlip)
                {
                    rotateFlipType = rotateFlipType.Plus(RotateFlipType.RotateNoneFlipX);
                }

                if (IsVerticalFlip)
                {
                    // In System.Drawing, Rotate180FlipX has the same value as RotateNoneFlipY, so
                    // this stands for the vertical flip and is combined through Plus with any
                    // horizontal flip.
                    rotateFlipType = rotateFlipType.Plus(RotateFlipType.Rotate180FlipX);
                }

                SourceItem.RotateFlip = rotateFlipType;
            }
            else
            {
                SourceItem.CropRect = new Rect(0, 0, SourceSize.Width, SourceSize.Height);
                SourceItem.Angle = 0;
                SourceItem.RotateFlip = RotateFlipType.RotateNoneFlipNone;
            }
        }

        /// <summary>
        /// 裁切和翻转 PlaySize刷新
        /// </summary>
        public void RefreshPlaySize()
        {
            // In crop mode the player shows the full source, and in rotate mode it shows the
            // rotated output size. A result larger than the source on either axis is passed
            // through Scale against SourceSize.
            PlaySize = IsCroping ? SourceSize : PreviewSize;
            if(PlaySize.Width>SourceSize.Width|| playSize.Height > SourceSize.Height)
            {
                PlaySize = PlaySize.Scale(SourceSize);
            }
        }

        /// <summary>
        /// Keeps the current play state and position, treating a missing player or server as
        /// paused.
        /// </summary>
        public void SetPreview()
        {
            var playing = PlayerVM?.PlayerServer?.Playing;
            SetPreview(playing ?? false, Progress);
        }

        public void SetPreview(bool playing, double progress)
        {
            // Crop mode resets the item to its full frame so the raw source plays. Rotate mode
            // applies the crop, angle and flips and renders the edited output at PreviewSize.
            SetPara(!IsCroping);

            if (IsCroping)
            {
                PlayerService.Preview(SourceItem, playing, progress);
            }
            else
            {
                EditeOperate.Instance.Preview(new List<VideoItem>() { SourceItem }, PreviewSize, playing, progress);
            }
        }
    }
}
