/*
 * Edits the first preset of a conversion profile in a dialog. The caller sets Profiles, Profile
 * and Quality before the form's handle is created, and reads Profile and Quality back after an OK
 * close. When the handle is created, the profile and its preset are looked up by name in Profiles
 * and their video and audio entries are merged. The merged entries supply the codec lists, and
 * choosing a codec fills the dependent size, rate, bit rate and channel lists from that codec's
 * comma-separated values, or from the static defaults when it gives none. On OK, OnFormClosed
 * replaces Profile with a copy holding one new custom preset built from the selections, where each
 * 'original' choice keeps the preset's own value.
 */
using Zenvitor.CustomTypes;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using Zenvitor.Utils.VideoConverter.Resources.Images;
using Zenvitor.VideoConverter.Resources;
using Images = Zenvitor.Utils.VideoConverter.Resources.Images.Images;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.UserControlConvert.Forms
{
    internal partial class FormPresetSetting : FormBase
    {
        //https://trac.ffmpeg.org/wiki/Encode/H.264
        private static readonly string[] DefaultVideoResolution = new[] {
            "1920x1080", "1600x1200", "1600x1024", "1408x1152", "1366x768", "1280x1024",
            "1280x720", "1024x768", "960x540", "852x480", "800x600", "768x576", "720x576",
            "720x480", "704x576", "640x480", "640x360", "640x350", "480x320", "432x240",
            "400x240", "352x288", "352x240", "320x240", "320x200", "240x180", "240x160",
            "176x144", "128x96"
        }.OrderByDescending(s => s, new StringToResolutionComparer()).Select(s =>
        {
            // The defaults are first sorted widest-first by StringToResolutionComparer. Each 'WxH'
            // is then rewritten with a spaced separator, so '1280x720' becomes '1280 x 720'. That
            // is the same form drpbtnVideoCodec_SelectedItemChanged builds from the preset's width
            // and height before selecting it.
            string[] parts = s.Split("x ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
            return parts.Length == 2 ? $"{parts[0]} x {parts[1]}" : s;
        }).ToArray();
        /// <summary>
        /// Sorted by numeric value, highest first, so the list reads 60, 59.94, 50 down to 12.
        /// </summary>
        private static readonly string[] DefaultVideoFrameRate = new[] {
            "60", "59.94", "50", "30", "29.97", "25", "24", "23.976", "15", "12"
        }.OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
        //https://en.wikipedia.org/wiki/List_of_streaming_media_systems#Recommended_upload_bitrate
        private static readonly string[] DefaultVideoBitRate = new[] {
            "40000", "30000", "20000", "15000", "10000", "8000", "6000", "4000", "2000",
            "1500", "1200", "1000", "900", "768", "512", "384"
        }.OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
        /// <summary>
        /// Channels are wrapped in DisplayString and sorted by Value. The audio handler fills the
        /// channel list with DisplayString items too, and OnFormClosed unwraps Value from the
        /// selected one.
        /// </summary>
        private static readonly DisplayString[] DefaultAudioChannel = new[] {
            new DisplayString("Stereo"), new DisplayString("Mono"), new DisplayString("Quad"),
            new DisplayString("Downmix"), new DisplayString("4.0"), new DisplayString("5.0"),
            new DisplayString("5.0(side)"), new DisplayString("5.1"), new DisplayString("5.1(side)"),
            new DisplayString("7.1"), new DisplayString("7.1(wide)")
        }.OrderBy(s => s.Value).ToArray();
        /// <summary>
        /// Sorted numerically, not ordinally. An ordinal descending sort would put '8000' above
        /// '48000'.
        /// </summary>
        private static readonly string[] DefaultAudioSampleRate = new[] {
            "48000", "44100", "32000", "24000", "22050", "16000", "12000", "11025", "8000"
        }.OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
        /// <summary>
        /// Sorted numerically, so '320' comes before '96', the reverse of an ordinal compare.
        /// </summary>
        private static readonly string[] DefaultAudioBitRate = new[] {
            "320", "256", "192", "160", "128", "96", "64", "48", "32"
        }.OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();

        /// <summary>
        /// These arrays hold the merged audio and video entries of the matched profile and preset,
        /// built in OnHandleCreated. The codec handlers look up the selected codec here, ignoring
        /// case.
        /// </summary>
        private ProfileAudio[] _patchedAudios;
        private ProfileVideo[] _patchedVideos;
        /// <summary>
        /// These are the entries in Profiles whose names match Profile and its first preset.
        /// Profile itself is only the copy being edited.
        /// </summary>
        private ProfilePreset _presetInFile;
        private Profile _profileInFile;

        /// <summary>
        /// InitializeComponent runs first so the controls exist before BindingControlData
        /// subscribes to the window state.
        /// </summary>
        public FormPresetSetting()
        {
            InitializeComponent();
            BindingControlData();
        }

        /// <summary>
        /// Profiles must be non-empty and Profile must carry at least one preset before the handle
        /// is created, or OnHandleCreated throws. Only Presets[0] is read and replaced.
        /// </summary>
        public Profile[] Profiles { get; set; }
        public Profile Profile { get; set; }
        /// <summary>
        /// 0 means standard, 1 means high, and any other value means custom. OnFormClosed writes -1
        /// for custom.
        /// </summary>
        public int Quality { get; set; }

        /// <summary>
        /// The title icon is the entry assembly's icon at a DPI-scaled 16x16. Every dropdown button
        /// shares the same three arrow images.
        /// </summary>
        protected override void LoadImages()
        {
            picIcon.Image = new Icon(IconHelper.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();

            btnMin.NormalImage = Images.FormButtonMinimizeNormal;
            btnMin.HoverImage = Images.FormButtonMinimizeHover;
            btnMin.DownImage = Images.FormButtonMinimizeDown;

            chkMax.NormalImage = Images.FormButtonMaximizeNormal;
            chkMax.HoverImage = Images.FormButtonMaximizeHover;
            chkMax.DownImage = Images.FormButtonMaximizeDown;
            chkMax.NormalImageChecked = Images.FormButtonRestoreNormal;
            chkMax.HoverImageChecked = Images.FormButtonRestoreHover;
            chkMax.DownImageChecked = Images.FormButtonRestoreDown;

            btnClose.NormalImage = Images.FormButtonCloseNormal;
            btnClose.HoverImage = Images.FormButtonCloseHover;
            btnClose.DownImage = Images.FormButtonCloseDown;

            drpbtnVideoCodec.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnVideoCodec.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnVideoCodec.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnVideoFps.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnVideoFps.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnVideoFps.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnVideoResolution.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnVideoResolution.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnVideoResolution.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnVideoBitRate.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnVideoBitRate.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnVideoBitRate.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnAudioCodec.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnAudioCodec.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnAudioCodec.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnAudioSampleRate.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnAudioSampleRate.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnAudioSampleRate.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnAudioChannel.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnAudioChannel.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnAudioChannel.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;

            drpbtnAudioBitRate.NormalDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowNormal;
            drpbtnAudioBitRate.HoverDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowHover;
            drpbtnAudioBitRate.DownDropDownButtonImage =
                Images.ConvertButtonFileFormatArrowDown;
        }

        /// <summary>
        /// Captions come from Languages by key. Both bit rate labels share the 'bitrate' key.
        /// </summary>
        protected override void LoadText()
        {
            Text = Languages.Get("preset_title");

            btnMin.TooltipText = Languages.Get("main_tip_min");
            chkMax.TooltipText = Languages.Get("main_tip_max");
            chkMax.TooltipTextChecked = Languages.Get("main_tip_restore");
            btnClose.TooltipText = Languages.Get("main_tip_close");

            btnOK.Text = Languages.Get("ok");
            btnCancel.Text = Languages.Get("cancel");

            grpQuality.Text = Languages.Get("video_quality");
            rdbtnQualityHigh.Text = Languages.Get("high_quality");
            rdbtnQualityStandard.Text = Languages.Get("standard_quality");
            rdbtnQualityCustom.Text = Languages.Get("custom");

            grpVideo.Text = Languages.Get("video");
            lblVideoCodec.Text = Languages.Get("video_codec");
            lblVideoFps.Text = Languages.Get("frame_rate");
            lblVideoResolution.Text = Languages.Get("frame_size");
            lblVideoBitRate.Text = Languages.Get("bitrate");

            grpAudio.Text = Languages.Get("audio");
            lblAudioCodec.Text = Languages.Get("audio_codec");
            lblAudioSampleRate.Text = Languages.Get("sample_rate");
            lblAudioChannel.Text = Languages.Get("channels");
            lblAudioBitRate.Text = Languages.Get("bitrate");
        }

        private void BindingControlData()
        {
            // Keeps the maximize checkbox matching the window state. A change to minimized is
            // ignored, so the checkbox keeps showing the state the window returns to.
            WindowStateChanged += (sender, args) =>
            {
                if (args.NewData != FormWindowState.Minimized)
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
            };
        }

        protected override void OnHandleCreated(EventArgs e)
        {
            // These checks run before base.OnHandleCreated, so a dialog shown without its inputs
            // fails at once. Presets[0] must exist because every later step reads it.
            if (Profiles.IsNullOrEmpty())
                throw new ArgumentNullException(nameof(Profiles));
            if (Profile == null || Profile.Presets.IsNullOrEmpty())
                throw new ArgumentNullException(nameof(Profile));

            // The match is by name, ignoring case. The entry from Profiles, not the caller's copy,
            // supplies the full lists of choices.
            _profileInFile = Profiles.FirstOrDefault(profile =>
                profile.Name.Equals(Profile.Name, StringComparison.OrdinalIgnoreCase));
            if (_profileInFile == null)
                throw new NullReferenceException("Profile not found!");

            _presetInFile = _profileInFile.Presets.FirstOrDefault(preset =>
                preset.Name.Equals(Profile.Presets[0].Name, StringComparison.OrdinalIgnoreCase));
            if (_presetInFile == null)
                throw new NullReferenceException("Preset not found!");

            // Merges the profile's video entries with the preset's, counting a null list as empty.
            // For each pair, the lambda clones the profile entry and overwrites only the fields
            // the preset entry sets. For example, a profile FrameRate of '30,25' with a preset
            // FrameRate of '25' yields '25', and the other fields stay as in the profile.
            _patchedVideos = (_profileInFile.Videos ?? new ProfileVideo[0]).Patch(_presetInFile.Videos ?? new ProfileVideo[0],
                (older, newer) =>
                {
                    var video = older.DeepClone();
                    if (!string.IsNullOrEmpty(newer.Height)) video.Height = newer.Height;
                    if (!string.IsNullOrEmpty(newer.Width)) video.Width = newer.Width;
                    if (!string.IsNullOrEmpty(newer.FrameRate)) video.FrameRate = newer.FrameRate;
                    if (!string.IsNullOrEmpty(newer.BitRate)) video.BitRate = newer.BitRate;
                    if (!string.IsNullOrEmpty(newer.FrameSize)) video.FrameSize = newer.FrameSize;
                    return video;
                }).ToArray();
            // When the preset lists its own videos, only merged entries that compare equal to one
            // of them are kept, so the preset narrows the codec choices. With none listed, every
            // merged entry stays.
            if (!_presetInFile.Videos.IsNullOrEmpty())
                _patchedVideos = _patchedVideos.Intersect(_presetInFile.Videos).ToArray();
            _patchedAudios = (_profileInFile.Audios ?? new ProfileAudio[0]).Patch(_presetInFile.Audios ?? new ProfileAudio[0],
                (older, newer) =>
                {
                    // An audio pair is merged only when the profile entry isn't IsNew and the
                    // preset entry isn't IsEmpty. Otherwise the profile entry itself is returned,
                    // not a clone.
                    if (!older.IsNew && !newer.IsEmpty)
                    {
                        var audio = older.DeepClone();
                        if (!string.IsNullOrEmpty(newer.SampleRate)) audio.SampleRate = newer.SampleRate;
                        if (!string.IsNullOrEmpty(newer.Channels)) audio.Channels = newer.Channels;
                        if (!string.IsNullOrEmpty(newer.BitRate)) audio.BitRate = newer.BitRate;
                        return audio;
                    }
                    return older;
                }).ToArray();
            if (!_presetInFile.Audios.IsNullOrEmpty())
                _patchedAudios = _patchedAudios.Intersect(_presetInFile.Audios).ToArray();

            // For a preset keyed '4K' (ignoring case), video codecs are limited to CodecInfo video
            // codecs whose FK converts to a positive integer. For any other key the array is
            // empty, which the filter below treats as no limit. An empty result from the 4K query
            // is also treated as no limit.
            string[] validVideoCodecs = string.Equals(Profile.Presets[0].Key, "4K", StringComparison.OrdinalIgnoreCase)
                ? CodecInfo.Codecs.Where(codec => codec.Type.Equals("Video", StringComparison.OrdinalIgnoreCase) &&
                                                  Convert.ToInt32(codec.FK) > 0).Select(codec => codec.Name).ToArray()
                : new string[0];

            // Codec names from the merged videos, with blank ones dropped, sorted ignoring case
            // and boxed as objects for the dropdown.
            var names = _patchedVideos.Select(video => video.Codec)
                .Where(s => !string.IsNullOrEmpty(s))
                .Where(s => validVideoCodecs.IsNullOrEmpty() || validVideoCodecs.Contains(s, StringComparer.OrdinalIgnoreCase))
                .OrderBy(s => s, StringComparer.OrdinalIgnoreCase).OfType<object>().ToList();
            // With no codecs, the list holds only the localized 'original' entry, which
            // OnFormClosed maps back to the preset's own codec.
            drpbtnVideoCodec.Items = (!names.IsNullOrEmpty()
                ? names
                : new List<object> { Languages.Get("original") }).AsReadOnly();

            names = _patchedAudios.Select(video => video.Codec)
                .Where(s => !string.IsNullOrEmpty(s))
                .OrderBy(s => s, StringComparer.OrdinalIgnoreCase).OfType<object>().ToList();
            drpbtnAudioCodec.Items = (!names.IsNullOrEmpty()
                ? names
                : new List<object> { Languages.Get("original") }).AsReadOnly();

            // The base handler runs last, after both codec lists are in place.
            base.OnHandleCreated(e);
        }

        protected override void OnLoad(EventArgs e)
        {
            Height = DpiEx.GetScaledValue(528, DpiEx.ScaleXY.X);

            if (!NoMouseEvent)
                SetMouseHandler(this, null);

            base.OnLoad(e);

            // Quality is applied before the codecs are selected, because
            // drpbtnVideoCodec_SelectedItemChanged reads the quality radio buttons to set the bit
            // rate text.
            switch (Quality)
            {
                case 0:
                    rdbtnQualityStandard.Checked = true;
                    break;
                case 1:
                    rdbtnQualityHigh.Checked = true;
                    break;
                default:
                    rdbtnQualityCustom.Checked = true;
                    break;
            }

            // With no codec in the preset, the last item is selected: the alphabetically last
            // codec, or the lone 'original' entry when the list had none. Otherwise the item is
            // chosen by the preset's codec name.
            string codec = Profile.Presets[0].Video?.Codec;
            if (string.IsNullOrEmpty(codec))
                drpbtnVideoCodec.SelectedIndex = drpbtnVideoCodec.Items.Count - 1;
            else
                drpbtnVideoCodec.SelectedItem = codec;

            // The audio codec follows the same rule as the video codec.
            codec = Profile.Presets[0].Audio?.Codec;
            if (string.IsNullOrEmpty(codec))
                drpbtnAudioCodec.SelectedIndex = drpbtnAudioCodec.Items.Count - 1;
            else
                drpbtnAudioCodec.SelectedItem = codec;
        }

        /// <summary>
        /// Only an OK close rewrites Quality and Profile. A cancel leaves the caller's values
        /// untouched.
        /// </summary>
        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            if (DialogResult == DialogResult.OK)
            {
                // This is the inverse of the switch in OnLoad: custom gives -1, standard gives 0
                // and high gives 1.
                Quality = rdbtnQualityCustom.Checked ? -1 : (rdbtnQualityStandard.Checked ? 0 : 1);
                // Splits the selected frame size on 'x' and spaces, so '1280 x 720' gives '1280'
                // for Width and '720' for Height.
                var resolutions = Convert.ToString(drpbtnVideoResolution.SelectedItem)
                    .Split("x ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                ProfilePreset inPreset = Profile.Presets.FirstOrDefault();
                // Builds a copy of Profile with one preset: a copy of the first preset with a new
                // Guid and Key 'custom'. Each field takes the dropdown's value unless 'original'
                // is selected, in which case the preset's own value is kept. Video bit rate also
                // keeps the preset's value while its dropdown is disabled by high or standard
                // quality. Channel and audio bit rate items may be DisplayString, so their Value
                // is taken. A preset without Video or Audio gets null there.
                Profile = new Profile(Profile)
                {
                    Presets = new []
                    {
                        new ProfilePreset(inPreset)
                        {
                            Guid = Guid.NewGuid(),
                            Key = "custom",
                            Video = inPreset == null || inPreset.Video == null
                                ? null
                                : new ProfileVideo
                                {
                                    Codec = Languages.Get("original").Equals(drpbtnVideoCodec.SelectedItem) ? inPreset.Video.Codec : Convert.ToString(drpbtnVideoCodec.SelectedItem),
                                    FrameRate = Languages.Get("original").Equals(drpbtnVideoFps.SelectedItem) ? inPreset.Video.FrameRate : Convert.ToString(drpbtnVideoFps.SelectedItem),
                                    BitRate = Languages.Get("original").Equals(drpbtnVideoBitRate.SelectedItem) || !drpbtnVideoBitRate.Enabled ? inPreset.Video.BitRate : Convert.ToString(drpbtnVideoBitRate.SelectedItem),
                                    Width = Languages.Get("original").Equals(drpbtnVideoResolution.SelectedItem) || resolutions.IsNullOrEmpty() ? inPreset.Video.Width : resolutions[0],
                                    Height = Languages.Get("original").Equals(drpbtnVideoResolution.SelectedItem) || resolutions.IsNullOrEmpty() ? inPreset.Video.Height : resolutions[1]
                                },
                            Audio = inPreset == null || inPreset.Audio == null
                                ? null
                                : new ProfileAudio
                                {
                                    Codec = Languages.Get("original").Equals(drpbtnAudioCodec.SelectedItem) ? inPreset.Audio.Codec : Convert.ToString(drpbtnAudioCodec.SelectedItem),
                                    Channels = Languages.Get("original").Equals(Convert.ToString(drpbtnAudioChannel.SelectedItem)) ? inPreset.Audio.Channels : drpbtnAudioChannel.SelectedItem is DisplayString
                                        ? ((DisplayString)drpbtnAudioChannel.SelectedItem).Value
                                        : Convert.ToString(drpbtnAudioChannel.SelectedItem),
                                    SampleRate = Languages.Get("original").Equals(drpbtnAudioSampleRate.SelectedItem) ? inPreset.Audio.SampleRate : Convert.ToString(drpbtnAudioSampleRate.SelectedItem),
                                    BitRate = Languages.Get("original").Equals(Convert.ToString(drpbtnAudioBitRate.SelectedItem)) ? inPreset.Audio.BitRate : drpbtnAudioBitRate.SelectedItem is DisplayString
                                        ? ((DisplayString)drpbtnAudioBitRate.SelectedItem).Value
                                        : Convert.ToString(drpbtnAudioBitRate.SelectedItem)
                                }
                        }
                    }
                };
            }

            base.OnFormClosed(e);
        }

        #region Event

        /// <summary>
        /// Opens the system menu under the icon. The icon's Left and Bottom are converted to a
        /// screen point, packed by MakeInt, and sent with WM_GETSYSMENU to this form's handle.
        /// </summary>
        private void picIcon_Click(object sender, EventArgs e)
        {
            var control = sender as Control;
            if (control != null)
            {
                Point screenpoint = control.PointToScreen(new Point(control.Left, control.Bottom));
                NativeMethods.SendMessage(new HandleRef(this, Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0,
                    screenpoint.X.MakeInt(screenpoint.Y));
            }
        }


        /// <summary>
        /// Walks up the Owner chain to the topmost form and minimizes it; for example, dialog to
        /// settings to main stops at main. In Windows Forms, owned forms are minimized along with
        /// their owner. A dialog with no owner minimizes itself.
        /// </summary>
        private void btnMin_Click(object sender, EventArgs e)
        {
            Form formMain = Owner;
            while (formMain != null && formMain.Owner != null)
                formMain = formMain.Owner;
            if (formMain != null)
                formMain.WindowState = FormWindowState.Minimized;
            else
                WindowState = FormWindowState.Minimized;
        }

        /// <summary>
        /// Maximizes when checked and restores when cleared. The handler from BindingControlData
        /// keeps the checkbox in step when the state changes the other way.
        /// </summary>
        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            WindowState = ((Controls.Common.ImageCheckBox)sender).Checked
                ? FormWindowState.Maximized
                : FormWindowState.Normal;
        }

        /// <summary>
        /// The title-bar close counts as a cancel, the same as btnCancel.
        /// </summary>
        private void btnClose_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// DialogResult is set before Close so OnFormClosed sees OK and builds the new preset.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        /// <summary>
        /// The Tag of the checked quality radio picks the bit rate mode. 'high' and 'standard'
        /// disable the bit rate dropdown and show the radio's caption in it, while 'custom' enables
        /// it and shows the selected bit rate. Events from the radio being unchecked are skipped,
        /// so each switch is handled once.
        /// </summary>
        private void rdbtnQuality_CheckedChanged(object sender, EventArgs e)
        {
            var button = sender as Controls.Common.ImageRadioButton;
            if (button != null && button.Checked)
            {
                switch (button.Tag as string)
                {
                    case "high":
                        drpbtnVideoBitRate.Enabled = false;
                        drpbtnVideoBitRate.Text = button.Text;
                        break;
                    case "standard":
                        drpbtnVideoBitRate.Enabled = false;
                        drpbtnVideoBitRate.Text = button.Text;
                        break;
                    case "custom":
                        drpbtnVideoBitRate.Enabled = true;
                        drpbtnVideoBitRate.Text = Convert.ToString(drpbtnVideoBitRate.SelectedItem);
                        break;
                }
            }
        }

        /// <summary>
        /// Rebuilds the frame size, frame rate and bit rate lists for the selected codec, then
        /// reselects the values stored in the preset.
        /// </summary>
        private void drpbtnVideoCodec_SelectedItemChanged(object sender, DataChangedEventArgs<object> e)
        {
            string[] resolutions = null;
            string[] fpses = null;
            string[] bitRates = null;

            // Finds the merged entry whose codec matches the selection, ignoring case. Nothing
            // matches when the 'original' entry is selected, so all three arrays stay null and the
            // defaults are used.
            var video = _patchedVideos.FirstOrDefault(current => string.Equals(current.Codec, Convert.ToString(drpbtnVideoCodec.SelectedItem), StringComparison.OrdinalIgnoreCase));
            if (video != null)
            {
                // Each field is a comma-separated list. 'Original', 'Default' and 'Auto' are
                // dropped because the dropdown gets its own localized 'original' entry. For
                // example, '1280x720,Auto,1920x1080' becomes '1920 x 1080' then '1280 x 720'.
                resolutions = (!string.IsNullOrEmpty(video.FrameSize) ? video.FrameSize : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                    .Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase))
                    .OrderByDescending(s => s, new StringToResolutionComparer()).Select(s =>
                    {
                        string[] parts = s.Split("x ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                        return parts.Length == 2 ? $"{parts[0]} x {parts[1]}" : s;
                    }).ToArray();
                fpses = (!string.IsNullOrEmpty(video.FrameRate) ? video.FrameRate : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase)).OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
                bitRates = (!string.IsNullOrEmpty(video.BitRate) ? video.BitRate : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase))
                    .OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
            }

            // An empty parsed list, or no matching entry, falls back to the static defaults. The
            // localized 'original' entry is passed to StartWith, and the selection code below
            // treats index 0 as that entry.
            drpbtnVideoResolution.Items =
                (!resolutions.IsNullOrEmpty() ? resolutions : DefaultVideoResolution).StartWith(Languages.Get("original")).OfType<object>().ToList().AsReadOnly();
            drpbtnVideoFps.Items = (!fpses.IsNullOrEmpty() ? fpses : DefaultVideoFrameRate).StartWith(Languages.Get("original")).OfType<object>().ToList().AsReadOnly();
            drpbtnVideoBitRate.Items =
                (!bitRates.IsNullOrEmpty() ? bitRates : DefaultVideoBitRate).StartWith(Languages.Get("original")).OfType<object>().ToList().AsReadOnly();

            // Width and Height are joined as 'W x H' to match the list's format. A missing video,
            // width or height counts as no value.
            string resolution = Profile.Presets[0].Video == null || string.IsNullOrWhiteSpace(Profile.Presets[0].Video.Width) || string.IsNullOrWhiteSpace(Profile.Presets[0].Video.Height)
                    ? null
                    : $"{Profile.Presets[0].Video.Width} x {Profile.Presets[0].Video.Height}";
            // No value, or one of the generic words, selects index 0.
            if (string.IsNullOrEmpty(resolution) || new[] { "Original", "Default", "Auto" }.Contains(resolution, StringComparer.OrdinalIgnoreCase))
                drpbtnVideoResolution.SelectedIndex = 0;
            else
                drpbtnVideoResolution.SelectedItem = resolution;
            string fps = Profile.Presets[0].Video == null ? null : Profile.Presets[0].Video.FrameRate;
            if (string.IsNullOrEmpty(fps) || new[] { "Original", "Default", "Auto" }.Contains(fps, StringComparer.OrdinalIgnoreCase))
                drpbtnVideoFps.SelectedIndex = 0;
            else
                drpbtnVideoFps.SelectedItem = fps;
            // After the bit rate is selected, the displayed text is set: the quality radio's
            // caption when high or standard is checked, otherwise the selected bit rate.
            string bitRate = Profile.Presets[0].Video == null ? null : Profile.Presets[0].Video.BitRate;
            if (string.IsNullOrEmpty(bitRate) || new[] { "Original", "Default", "Auto" }.Contains(bitRate, StringComparer.OrdinalIgnoreCase))
                drpbtnVideoBitRate.SelectedIndex = 0;
            else
                drpbtnVideoBitRate.SelectedItem = bitRate;

            //设置显示Text
            if (rdbtnQualityHigh.Checked)
                drpbtnVideoBitRate.Text = rdbtnQualityHigh.Text;
            else if (rdbtnQualityStandard.Checked)
                drpbtnVideoBitRate.Text = rdbtnQualityStandard.Text;
            else
                drpbtnVideoBitRate.Text = Convert.ToString(drpbtnVideoBitRate.SelectedItem);
        }

        /// <summary>
        /// Audio counterpart of the video handler. Sample rates stay strings, while channels and
        /// bit rates become DisplayString items, sorted by name and by descending number
        /// respectively.
        /// </summary>
        private void drpbtnAudioCodec_SelectedItemChanged(object sender, DataChangedEventArgs<object> e)
        {
            string[] sampleRates = null;
            DisplayString[] channels = null;
            DisplayString[] bitRates = null;

            var audio = _patchedAudios.FirstOrDefault(current => string.Equals(current.Codec, Convert.ToString(drpbtnAudioCodec.SelectedItem), StringComparison.OrdinalIgnoreCase));
            if (audio != null)
            {
                sampleRates = (!string.IsNullOrEmpty(audio.SampleRate) ? audio.SampleRate : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase)).OrderByDescending(s => s, new StringToDicimalComparer()).ToArray();
                channels = (!string.IsNullOrEmpty(audio.Channels) ? audio.Channels : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase)).OrderBy(s => s, StringComparer.OrdinalIgnoreCase).Select(s => new DisplayString(s)).ToArray();
                bitRates = (!string.IsNullOrEmpty(audio.BitRate) ? audio.BitRate : string.Empty)
                    .Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Where(s => !new[] { "Original", "Default", "Auto" }.Contains(s, StringComparer.OrdinalIgnoreCase)).OrderByDescending(s => s, new StringToDicimalComparer()).Select(s => new DisplayString(s)).ToArray();
            }

            drpbtnAudioSampleRate.Items = (!sampleRates.IsNullOrEmpty() ? sampleRates : DefaultAudioSampleRate).StartWith(Languages.Get("original")).OfType<object>().ToList().AsReadOnly();
            // Channels and bit rates are cast to object before StartWith so the string 'original'
            // entry can join a DisplayString sequence. Default bit rates are wrapped in
            // DisplayString to match the parsed ones.
            drpbtnAudioChannel.Items = (!channels.IsNullOrEmpty() ? channels : DefaultAudioChannel).OfType<object>().StartWith(Languages.Get("original")).ToList().AsReadOnly();
            drpbtnAudioBitRate.Items = (!bitRates.IsNullOrEmpty()
                ? bitRates
                : DefaultAudioBitRate.Select(s => new DisplayString(s))).OfType<object>().StartWith(Languages.Get("original")).ToList().AsReadOnly();

            string sampleRate = Profile.Presets[0].Audio == null ? null : Profile.Presets[0].Audio.SampleRate;
            if (string.IsNullOrEmpty(sampleRate) || new[] { "Original", "Default", "Auto" }.Contains(sampleRate, StringComparer.OrdinalIgnoreCase))
                drpbtnAudioSampleRate.SelectedIndex = 0;
            else
                drpbtnAudioSampleRate.SelectedItem = sampleRate;
            // The preset's channel and bit rate values are wrapped in DisplayString so they are
            // selected among DisplayString items.
            string channel = Profile.Presets[0].Audio == null ? null : Profile.Presets[0].Audio.Channels;
            if (string.IsNullOrEmpty(channel) || new[] { "Original", "Default", "Auto" }.Contains(channel, StringComparer.OrdinalIgnoreCase))
                drpbtnAudioChannel.SelectedIndex = 0;
            else
                drpbtnAudioChannel.SelectedItem = new DisplayString(channel);
            string bitRate = Profile.Presets[0].Audio == null ? null : Profile.Presets[0].Audio.BitRate;
            if (string.IsNullOrEmpty(bitRate) || new[] { "Original", "Default", "Auto" }.Contains(bitRate, StringComparer.OrdinalIgnoreCase))
                drpbtnAudioBitRate.SelectedIndex = 0;
            else
                drpbtnAudioBitRate.SelectedItem = new DisplayString(bitRate);
        }

        #endregion

        #region Tools

        /// <summary>
        /// Orders numeric strings by value, parsed with the invariant culture so '59.94' reads the
        /// same in any locale. For example, Compare('320', '96') is positive where an ordinal
        /// compare is negative. If either string fails to parse, both are compared ordinally.
        /// </summary>
        private class StringToDicimalComparer : IComparer<string>
        {
            public int Compare(string x, string y)
            {
                try
                {
                    return decimal.Compare(Convert.ToDecimal(x, System.Globalization.CultureInfo.InvariantCulture), Convert.ToDecimal(y, System.Globalization.CultureInfo.InvariantCulture));
                }
                catch
                {
                    return string.CompareOrdinal(x, y);
                }
            }
        }

        /// <summary>
        /// Orders resolution strings by width, then by height. For '1280x1024' against '1280x720'
        /// the widths are equal, so 1024 &gt; 720 decides. Strings that don't split into two parts,
        /// or whose parts don't parse, fall back to ordinal order.
        /// </summary>
        private class StringToResolutionComparer : IComparer<string>
        {
            public int Compare(string x, string y)
            {
                try
                {
                    // Splitting on both 'x' and spaces, with empty entries removed, lets
                    // '1280x720' and '1280 x 720' each give two parts.
                    string[] sw = x.Split("x ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries),
                        sh = y.Split("x ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                    if (sw.Length != 2 || sh.Length != 2)
                        return string.CompareOrdinal(x, y);
                    int compare = decimal.Compare(Convert.ToDecimal(sw[0]), Convert.ToDecimal(sh[0]));
                    return compare != 0 ? compare : decimal.Compare(Convert.ToDecimal(sw[1]), Convert.ToDecimal(sh[1]));
                }
                catch
                {
                    return string.CompareOrdinal(x, y);
                }
            }
        }

        #endregion
    }
}
