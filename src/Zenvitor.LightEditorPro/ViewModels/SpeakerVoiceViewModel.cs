/*
 * Backs a popup where the user chooses a voice, sound type and volume for dubbed audio, either per
 * speaker or once for the whole video. RefreshSpeakerInfos fills the popup from the owning
 * VideoTranslateViewModel: it copies the main speaker list into PopupSpeakerInfos, picks a
 * selected speaker and loads the matching voice and volume. The click, add and delete commands
 * change only these popup copies and CurrentSpeakerInfo. OKCommand writes the result back to
 * MainVM, sends it to the server, and starts audio regeneration when a voice or volume changed.
 * Most handlers are async void, so their awaited steps can interleave with later clicks.
 */
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Views;
using GalaSoft.MvvmLight.Command;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Zenvitor.LightEditorPro.ViewModels
{
    public class SpeakerVoiceViewModel : GalaSoft.MvvmLight.ViewModelBase
    {
        /// <summary>
        /// Owner of the voice lists, the main speaker list and the server update calls; set once by
        /// the constructor.
        /// </summary>
        internal VideoTranslateViewModel MainVM { get; set; }
        public bool IsVoicePopupOpen
        {
            get { return isVoicePopupOpen; }
            set
            {
                Set(() => IsVoicePopupOpen, ref isVoicePopupOpen, value);
            }
        }
        public VoiceSubtitleInfo PopupSubtitleInfo { get; set; }
        public int PopupSoundTypeIndex
        {
            get { return popupSoundTypeIndex; }
            set
            {
                Set(() => PopupSoundTypeIndex, ref popupSoundTypeIndex, value);
            }
        }

        private VoicesItem popupVoicesItem;
        public VoicesItem PopupVoicesItem
        {
            get { return popupVoicesItem; }
            set
            {
                Set(() => PopupVoicesItem, ref popupVoicesItem, value);
            }
        }
        public int PopupVolume
        {
            get { return popupVolume; }
            set
            {
                Set(() => PopupVolume, ref popupVolume, value);
            }
        }
        public ICollectionView PopupSpeakerInfosView { get; set; }
        private SpeakerInfo currentSpeakerInfo;
        public SpeakerInfo CurrentSpeakerInfo
        {
            get { return currentSpeakerInfo; }
            set
            {
                Set(() => CurrentSpeakerInfo, ref currentSpeakerInfo, value);
            }
        }

        public GalaSoft.MvvmLight.Command.RelayCommand<object> ClickVioceItemCommand { get; private set; }
        public GalaSoft.MvvmLight.Command.RelayCommand<object> ClickSoundTypeCommand { get; private set; }
        public GalaSoft.MvvmLight.Command.RelayCommand<object> ClickSpeakerCommand { get; private set; }
        public GalaSoft.MvvmLight.Command.RelayCommand<object> DeleteSpeakerCommand { get; private set; }
        public GalaSoft.MvvmLight.Command.RelayCommand<object> OKCommand { get; private set; }
        public GalaSoft.MvvmLight.Command.RelayCommand AddSpeakerCommand { get; private set; }

        private bool isVoicePopupOpen = false;
        /// <summary>
        /// Starts at -1 until RefreshSpeakerInfos or a handler sets it; used as an index into
        /// MainVM.SoundTypeItems when voices are reloaded.
        /// </summary>
        private int popupSoundTypeIndex = -1;
        private int popupVolume = 100;
        /// <summary>
        /// Holds copies of MainVM's speakers rather than the same objects, so edits made in the
        /// popup reach the main list only when OK rebuilds it.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<SpeakerInfo> PopupSpeakerInfos { get; set; } = new System.Collections.ObjectModel.ObservableCollection<SpeakerInfo>();

        internal SpeakerVoiceViewModel(VideoTranslateViewModel videoTranslateVM)
        {
            MainVM = videoTranslateVM;
            PopupSpeakerInfosView = System.Windows.Data.CollectionViewSource.GetDefaultView(PopupSpeakerInfos);
            // Real speakers get OrderIndex 0 and the "Insert" row gets 1, so the sort keeps the
            // add row after every speaker.
            PopupSpeakerInfosView.SortDescriptions.Add(new System.ComponentModel.SortDescription("OrderIndex", System.ComponentModel.ListSortDirection.Ascending));
            PopupSpeakerInfosView.SortDescriptions.Add(new System.ComponentModel.SortDescription("SpeakerIndex", System.ComponentModel.ListSortDirection.Ascending));

            ClickVioceItemCommand = new RelayCommand<object>(param => ClickVioceItemCommandImpl(param));
            ClickSoundTypeCommand = new RelayCommand<object>(param => ClickSoundTypeCommandImpl(param));
            ClickSpeakerCommand = new RelayCommand<object>(param => ClickSpeakerCommandImpl(param));
            DeleteSpeakerCommand = new RelayCommand<object>(param => DeleteSpeakerCommandImpl(param));
            OKCommand = new RelayCommand<object>(param => OKCommandImpl(param));
            AddSpeakerCommand = new RelayCommand(() => AddSpeakerCommandImpl());
        }

        /// <summary>
        /// In speaker mode the volume and voiceName arguments are replaced by the selected
        /// speaker's values; they are used as given only when MainVM has no speakers or the list is
        /// empty.
        /// </summary>
        public async void RefreshSpeakerInfos(int volume, string voiceName, string speaker = "")
        {
            PopupSoundTypeIndex = 0;
            // The voice list must be reloaded for sound type 0 before GetVoicesItem below can look
            // a voice up in it.
            await MainVM.RefreshVoicesItems(PopupSoundTypeIndex);
            if (MainVM.HasSpeaker)
            {
                // Speakers used by at least one subtitle cannot be deleted; for example, if
                // subtitles use speaker0 and speaker1, an added speaker2 gets CanDelete true.
                List<string> speakerNames = MainVM.PreviewSubtitleList.Select(o => o.Speaker).Distinct().ToList();
                PopupSpeakerInfos.Clear();
                MainVM.SpeakerInfos.ToList().ForEach(info =>
                {
                    SpeakerInfo popupSpeakerInfo = new SpeakerInfo()
                    {
                        Title = info.Title,
                        OrderIndex = 0,
                        IsSelected = info.Title == speaker,
                        speaker = info.speaker,
                        voice = info.voice,
                        CanDelete = false,
                        IsAdd = false,
                        Volume=info.Volume,
                        language_local_code=info.language_local_code
                    };
                    if (!speakerNames.Contains(popupSpeakerInfo.speaker))
                    {
                        popupSpeakerInfo.CanDelete = true;
                    }
                    PopupSpeakerInfos.Add(popupSpeakerInfo);
                });
                SpeakerInfo firstSpeaker = null;
                // Looks up the requested speaker by its id and falls back to the first row when no
                // id was passed or no row matches.
                if (speaker != "")
                {
                    firstSpeaker = PopupSpeakerInfos.FirstOrDefault(o => o.speaker == speaker);
                }
                if (speaker == "" || firstSpeaker == null)
                {
                    firstSpeaker = PopupSpeakerInfos.FirstOrDefault();
                }
                if (firstSpeaker != null)
                {
                    CurrentSpeakerInfo = firstSpeaker;
                    firstSpeaker.IsSelected = true;
                    speaker = firstSpeaker.speaker;
                    voiceName = firstSpeaker.voice;
                    volume = firstSpeaker.Volume;
                }
                // Sentinel row that the list shows as the add button; every other handler skips it
                // by checking IsAdd.
                PopupSpeakerInfos.Add(new SpeakerInfo()
                {
                    Title = LangEx.Get("Insert"),
                    IsAdd = true,
                    OrderIndex = 1
                });
            }

            // Set at the top raises no change event when the index was already 0, so this forces
            // the bindings to refresh anyway.
            RaisePropertyChanged(nameof(PopupSoundTypeIndex));
            PopupVoicesItem = await MainVM.GetVoicesItem(voiceName);
            RaisePropertyChanged(nameof(PopupVoicesItem));
            PopupVolume = volume;
        }
        /// <summary>
        /// In speaker mode the picked voice is also written onto the current speaker's popup copy,
        /// which requires CurrentSpeakerInfo to be non-null.
        /// </summary>
        private void ClickVioceItemCommandImpl(object obj)
        {
            VoicesItem item = obj as VoicesItem;
            if (item != null)
            {
                PopupVoicesItem = item;
                if (MainVM.HasSpeaker)
                {
                    CurrentSpeakerInfo.voice = item.voice;
                }
            }
        }
        private async void ClickSoundTypeCommandImpl(object obj)
        {
            string soundType = obj as string;
            if (!String.IsNullOrEmpty(soundType))
            {
                // IndexOf returns -1 for a type not in SoundTypeItems, and that index is passed on
                // to the voice refresh.
                int index = MainVM.SoundTypeItems.IndexOf(soundType);
                PopupSoundTypeIndex = index;
                await MainVM.RefreshVoicesItems(PopupSoundTypeIndex);
                // Keeps the currently chosen voice if the reloaded list still yields it; otherwise
                // PopupVoicesItem keeps its previous value. PopupVoicesItem must already be set.
                VoicesItem item = await MainVM.GetVoicesItem(PopupVoicesItem.voice);
                if (item != null && item.voice != null)
                {
                    PopupVoicesItem = item;
                }
                RaisePropertyChanged(nameof(PopupVoicesItem));
            }
        }

        /// <summary>
        /// Loads the clicked speaker's volume and voice into the popup and resets the sound type to
        /// 0 before looking the voice up.
        /// </summary>
        private async void ClickSpeakerCommandImpl(object obj)
        {
            SpeakerInfo item = obj as SpeakerInfo;
            if (item != null)
            {
                CurrentSpeakerInfo = item;
                PopupVolume = item.Volume;
                PopupSoundTypeIndex = 0;
                await MainVM.RefreshVoicesItems(PopupSoundTypeIndex);
                VoicesItem voiceItem = await MainVM.GetVoicesItem(CurrentSpeakerInfo.voice);
                if (voiceItem != null && voiceItem.voice != null)
                {
                    PopupVoicesItem = voiceItem;
                }
                RaisePropertyChanged(nameof(PopupVoicesItem));
            }
        }
        private async void OKCommandImpl(object obj)
        {
            bool hasChanged = false;
            if (MainVM.HasSpeaker){
                // Snapshot taken before the Clear so each popup row can be compared with its
                // earlier state.
                List<SpeakerInfo> frontSpeakerInfos = MainVM.SpeakerInfos.ToList();
                MainVM.SpeakerInfos.Clear();
                PopupSpeakerInfos.ToList().ForEach(info =>
                {
                    if (!info.IsAdd)
                    {
                        // Only speakers used by subtitles are compared, so adding or editing a
                        // speaker that no subtitle uses never triggers audio regeneration.
                        if (!info.CanDelete)
                        {
                            SpeakerInfo frontSpeakerInfo = frontSpeakerInfos.FirstOrDefault(o => o.speaker == info.speaker);
                            // When no earlier speaker matches, frontSpeakerInfo is null and the
                            // row counts as changed unless its voice is also null and its volume
                            // compares equal to null.
                            if (!(info?.voice == frontSpeakerInfo?.voice && info?.Volume == frontSpeakerInfo?.Volume))
                            {
                                hasChanged = true;
                            }
                        }
                        // The add row is dropped and fresh objects are stored, so popup-only
                        // fields such as CanDelete and OrderIndex do not reach MainVM.
                        MainVM.SpeakerInfos.Add(new SpeakerInfo()
                        {
                            Title=info.Title,
                            speaker = info.speaker,
                            voice = info.voice,
                            Volume=info.Volume,
                            language_local_code=info.language_local_code
                        });
                    }
                });
                MainVM.UpdateSubtitleToServer(1);
                MainVM.RefreshSubtitleSpeakerVoice();
                if (hasChanged)
                {
                    MainVM.RefreshPartialAudioConvertVidib(true);
                }
            }
            else {
                // Without speakers, a single voice and volume apply to the whole video; if neither
                // differs from MainVM's values, the method returns without changing anything.
                if (MainVM.CurrentVoicesItem?.voice != PopupVoicesItem?.voice || MainVM.Volume != PopupVolume)
                {
                    hasChanged = true;
                }
                if (hasChanged)
                {
                    // The quota check gets 3, the source duration in seconds and the
                    // speaker-identification flag; a false result cancels the change before MainVM
                    // is touched.
                    bool canConvert=await MainVM.EquityLimit(3, MainVM.SourceItem.DescriptionBase.DurationValue.TotalSeconds, MainVM.SpeakerIdentification);
                    if (!canConvert)
                    {
                        return;
                    }
                }
                else
                {
                    return;
                }
                // Earlier values are kept so a failed partial audio build can restore them and
                // send them to the server again.
                VoicesItem frontVoicesItem = MainVM.CurrentVoicesItem;
                int frontVolume = MainVM.Volume;
                MainVM.CurrentVoicesItem = PopupVoicesItem;
                MainVM.Volume = PopupVolume;
                MainVM.UpdateVoiceToServer();
                // hasChanged is always true at this point, because every unchanged path has
                // already returned.
                if (hasChanged)
                {
                    bool isSuccess= await MainVM.StartToCreateParialAudio("");
                    if (!isSuccess)
                    {
                        MainVM.CurrentVoicesItem = frontVoicesItem;
                        MainVM.Volume = frontVolume;
                        MainVM.UpdateVoiceToServer();
                    }
                }
            }
        }
        /// <summary>
        /// After removal, if the deleted row was selected, the first remaining real speaker is
        /// selected instead; with none left, null is passed and the click handler ignores it.
        /// </summary>
        private void DeleteSpeakerCommandImpl(object obj)
        {
            SpeakerInfo item = obj as SpeakerInfo;
            if (item != null)
            {
                PopupSpeakerInfos.Remove(item);
                if (item.IsSelected)
                {
                    ClickSpeakerCommand?.Execute(PopupSpeakerInfos.FirstOrDefault(o => !o.IsAdd));
                }
            }
        }
        /// <summary>
        /// New ids continue from the largest numeric suffix: with speaker0 and speaker1 present,
        /// max is 1, the id becomes "speaker2" and the title ends in 3. A non-numeric suffix, an
        /// empty speaker list or a null CurrentSpeakerInfo throws; the exception is swallowed and
        /// no row is added, although the current speaker may already be deselected.
        /// </summary>
        private async void AddSpeakerCommandImpl()
        {
            try
            {
                CurrentSpeakerInfo.IsSelected = false;
                int max = PopupSpeakerInfos.Where(o => !o.IsAdd).Select(o => Convert.ToInt32(o.speaker.Replace("speaker", ""))).ToList().Max();
                string speaker = "speaker" + (max + 1).ToString();
                string title = LangEx.Get("SpeakerName") + (max + 2).ToString();
                PopupSoundTypeIndex = 0;
                await MainVM.RefreshVoicesItems(PopupSoundTypeIndex);
                // The new speaker starts with the first voice of sound type 0 at volume 100.
                string voice = MainVM.VoicesItems.FirstOrDefault()?.voice;
                SpeakerInfo item = new SpeakerInfo()
                {
                    Title = title,
                    OrderIndex = 0,
                    IsSelected = true,
                    speaker = speaker,
                    voice = voice,
                    CanDelete = true,
                    IsAdd = false,
                    Volume=100,
                    language_local_code=""
                };
                PopupSpeakerInfos.Add(item);
                // Selecting the new row loads its voice and volume into the popup controls.
                ClickSpeakerCommand.Execute(item);
            }
            catch (Exception)
            {
            }
        }
    }
}
