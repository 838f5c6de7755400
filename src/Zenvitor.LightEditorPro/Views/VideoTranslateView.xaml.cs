/*
 * Code-behind for a WPF view where a video's subtitles are edited as original/translation pairs,
 * with voice, speaker and language popups. The view model is taken from DataContext in Loaded, and
 * most handlers use it without a null check, so they depend on Loaded having run. Text edits set
 * the hasSourceChanged and hasTargetChanged flags, and the pointer's hover sets
 * hoveredSubtitleInfo. A delayed check in txtInput_LostFocus reads all three to decide whether to
 * upload. Playback progress drives list selection through ScrollToItem. Several popups open and
 * close in pairs of button and popup handlers, highlighting the line or button that opened them.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using GalaSoft.MvvmLight;
using RecCloud.WebServer.Model;
using RecCloud.WebServer.Model.AITextToVoice;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using Xceed.Wpf.Toolkit;
using static Zenvitor.LightEditorPro.Models.OperateHelper;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// VideoTranslateView.xaml 的交互逻辑
    /// </summary>
    public partial class VideoTranslateView : UserControl
    {
        /// <summary>
        /// Null until VideoTranslateView_Loaded casts DataContext.
        /// </summary>
        VideoTranslateViewModel vm;
        /// <summary>
        /// Set while the pointer is over a subtitle text box and cleared on leave.
        /// txtInput_LostFocus reads it after a short delay.
        /// </summary>
        private SubtitleInfo hoveredSubtitleInfo = null;
        /// <summary>
        /// When non-null, the popVoiceSet2 Opened and Closed handlers highlight and un-highlight
        /// this line instead of partVoiceTypeSetBtn2.
        /// </summary>
        VoiceSubtitleInfo selectedPopSubtitle = null;

        public VideoTranslateView()
        {
            InitializeComponent();
            // Both handlers are wired here so the window-level key hook is attached and removed
            // along with the view.
            Loaded += VideoTranslateView_Loaded;
            Unloaded += VideoTranslateView_Unloaded;
        }

        private void VideoTranslateView_Unloaded(object sender, RoutedEventArgs e)
        {
            // Without this, the main window would keep a reference to this view and keep routing
            // key presses to it after it leaves the visual tree.
            Application.Current.MainWindow.PreviewKeyDown -= MainWindow_PreviewKeyDown;
        }

        private void VideoTranslateView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as VideoTranslateViewModel;
            // Gives the view model a reference back to this control.
            vm.HostControl = this;

            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            // The hook is on the main window rather than on this control, so Ctrl+F works wherever
            // focus is inside the window.
            Application.Current.MainWindow.PreviewKeyDown += MainWindow_PreviewKeyDown;
        }

        private void MainWindow_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // The modifier test is an exact match, so Ctrl+Shift+F does not trigger it.
            if (e.Key == Key.F && Keyboard.Modifiers == ModifierKeys.Control)
            {
                // The event is not marked handled, so the key still reaches other handlers.
                if (vm.HasSubtitle)
                {
                    vm.FindReplaceCommand.Execute(null);
                }
            }
        }

        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            //判断拖拽进来的数据是不是文件
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                //设置成Copy并非实际进行复制文件，这只是向操作系统提供反馈。
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }

            // Marking the event handled keeps parent elements from overriding the chosen Effects.
            e.Handled = true;
        }

        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            // The cast yields null when no file list is present. The next line turns that into an
            // empty array.
            string[] paths = (string[])e.Data.GetData(DataFormats.FileDrop);
            // Extensions are compared lowercased with their dot. For example, "Clip.MP4" becomes
            // ".mp4", so OperateHelper.VideoFormats entries must use that form to match.
            List<string> validPaths = (paths ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(Path.GetExtension(o).ToLower())).ToList();
            OnFileDrop(validPaths);
        }

        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid file is imported. An empty list, such as a drop of only
            // non-video files, reports a format failure instead.
            if (validPaths.Count > 0 && vm != null)
            {
                vm.ImportFile(validPaths[0]);
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }

        /// <summary>
        /// progress is in seconds and subtitle times are in milliseconds. A line matches when
        /// BeginTime &lt;= progress*1000 &lt; EndTime. At 12.5 s the target is 12500, so a line
        /// from 12000 to 13000 matches, but a line ending exactly at 12500 does not.
        /// </summary>
        public void ScrollToItem(double progress)
        {
            List<VoiceSubtitleInfo> subtitleListTemp = vm.SubtitleList.ToList();
            VoiceSubtitleInfo item = subtitleListTemp.Where(o => o.BeginTime <= progress * 1000 && o.EndTime > progress * 1000).FirstOrDefault();

            if (item != null)
            {
                // Dispatcher.Invoke runs the block on the UI thread and blocks the caller until it
                // finishes, because selection and ScrollIntoView touch bound UI state.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // The other selections are cleared first so that only the matched line stays
                    // selected.
                    vm.SubtitleList.Where(o => o.IsSelected).ToList().ForEach(o => { o.IsSelected = false; });
                    item.IsSelected = true;
                    // The preview shows the line's pair, not the list item itself. The cast yields
                    // null if the pair is not a VoiceSubtitleInfo.
                    vm.CurrentPreviewSubtitle = item.OtherSubtitleInfo as VoiceSubtitleInfo;
                    if (vm.HasSpeaker)
                    {
                        // With speakers, the notification is raised explicitly so bindings re-read
                        // the preview even when the same object was assigned again.
                        vm.RaisePropertyChanged("CurrentPreviewSubtitle");
                    }
                    partSubtitleList.ScrollIntoView(item);
                });
            }
        }

        private void ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        private void partBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Border border = sender as Border;
            // The clicked row's data item is passed as the play command's parameter.
            vm.PlayCommand.Execute(border.DataContext);

        }

        /// <summary>
        /// 列表的滚轮事件，滚动交给外层ScrollViewer处理
        /// </summary>
        private void partListStyles_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (sender is ListBox lb)
            {
                // Wheel Delta is positive when scrolling up, so it is subtracted. A standard notch
                // of 120 moves the outer viewer by 40 pixels. Marking the event handled stops the
                // ListBox from scrolling on its own.
                OuterScrollViewer.ScrollToVerticalOffset(OuterScrollViewer.VerticalOffset - e.Delta / 3);
                e.Handled = true;
            }
        }

        private void txtSubtitle_MouseEnter(object sender, MouseEventArgs e)
        {
            hoveredSubtitleInfo = (sender as TextBox).DataContext as SubtitleInfo;
        }

        private void txtInputSubtitle_MouseLeave(object sender, MouseEventArgs e)
        {
            hoveredSubtitleInfo = null;
        }

        /// <summary>
        /// Set by the source and target TextChanged handlers, and cleared by txtInput_LostFocus
        /// when it uploads. The flags are shared by all lines, not kept per line.
        /// </summary>
        bool hasSourceChanged = false;
        bool hasTargetChanged = false;
        bool hasSourceSubstring = false;
        bool hasTargetSubstring = false;

        /// <summary>
        /// The 100 ms delay lets a MouseEnter on another box of the same line pair set
        /// hoveredSubtitleInfo before the check runs. If focus stays within the same
        /// original/translation pair, edit state is kept and nothing is uploaded.
        /// </summary>
        private void txtInput_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox textBox = sender as TextBox;
            SubtitleInfo subtitleInfo = textBox.DataContext as SubtitleInfo;

            // The delay runs on a pool thread so the UI stays responsive, and the check then
            // returns to the dispatcher.
            Task.Run(() =>
            {
                Thread.Sleep(100);
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // Uploads happen when the pointer is over no box, or over a line that is
                    // neither this one nor its pair. For example, moving from line A's original
                    // box to A's translation box finds A's pair hovered, so nothing is uploaded.
                    if (hoveredSubtitleInfo == null ||
                        (hoveredSubtitleInfo != subtitleInfo
                        && hoveredSubtitleInfo.OtherSubtitleInfo != subtitleInfo
                        && hoveredSubtitleInfo != subtitleInfo.OtherSubtitleInfo))
                    {
                        vm?.SetEditState();
                        vm?.SetPreviewEditState();

                        if (hasSourceChanged)
                        {
                            // Each flag is cleared before its upload so a later LostFocus does not
                            // send the same change again. The translation side passes 1 to
                            // UpdateSubtitleToServer.
                            hasSourceChanged = false;
                            vm?.UpdateSubtitleToServer();
                        }

                        if (hasTargetChanged)
                        {
                            hasTargetChanged = false;
                            vm?.UpdateSubtitleToServer(1);
                        }
                    }
                });
            });
        }

        private void sld_LostMouseCapture(object sender, MouseEventArgs e)
        {
            if (vm != null)
            {
                // These run when the slider releases the mouse, so the style is cached and
                // uploaded once per drag instead of on every value change.
                vm.SetCacheAss(true);
                vm.UpdateSubtitleStyleToServer();
            }
        }

        private void txtSourceInpu_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            VoiceSubtitleInfo info = tb.DataContext as VoiceSubtitleInfo;

            // The character limit is floor(duration in seconds × MaxTipInputLength). For example,
            // a 2500 ms line with MaxTipInputLength 4 gives floor(10.0) = 10, so an 11-character
            // text shows the tip.
            double duration = (info.EndTime - info.BeginTime) / 1000.0;
            int maxCount = (int)Math.Floor(duration * info.MaxTipInputLength); ;

            if (info.Text.Length > maxCount)
            {
                info.InputTip = string.Format(LangEx.Get("InputTip"), maxCount);
            }
            else
            {
                info.InputTip = "";
            }

            // Caches the edited line and marks the original side dirty for the next qualifying
            // LostFocus.
            vm.SetCacheAss(info);
            hasSourceChanged = true;
        }

        private void txtTargetInpu_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox tb = sender as TextBox;
            VoiceSubtitleInfo info = tb.DataContext as VoiceSubtitleInfo;

            // This box's DataContext is the original line, so the length tip is computed on its
            // pair, which holds the translated text.
            VoiceSubtitleInfo sub = info?.OtherSubtitleInfo as VoiceSubtitleInfo;
            if (sub != null)
            {
                double duration = (sub.EndTime - sub.BeginTime) / 1000.0;
                int maxCount = (int)Math.Floor(duration * sub.MaxTipInputLength); ;

                if (sub.Text.Length > maxCount)
                {
                    sub.InputTip = string.Format(LangEx.Get("InputTip"), maxCount);
                }
                else
                {
                    sub.InputTip = "";
                }


                vm.SetCacheAss(info);
            }

            // The target side is marked dirty even when the pair is missing. The partial audio
            // refresh runs on every keystroke.
            hasTargetChanged = true;
            vm?.RefreshPartialAudioConvertVidib(true);
        }


        private void btnPlay_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (vm != null && vm.CurrentVoicesItem != null)
            {
                // The playing state is toggled before the command runs, so the command sees the
                // new state.
                vm.CurrentVoicesItem.ItemAuditionIsPlay = !vm.CurrentVoicesItem.ItemAuditionIsPlay;
                vm.ListeningItemPlayCommand.Execute(vm.CurrentVoicesItem);
            }
            e.Handled = true;
        }

        private void partTanslateSingleBtn_MouseMove(object sender, MouseEventArgs e)
        {
            Console.WriteLine("partTanslateSingleBtn_MouseMove");
            Button button = sender as Button;
            // Each button carries its popup in Tag, and the popup is reopened on every mouse move
            // over the button.
            Popup pop = button.Tag as Popup;
            if (pop != null)
            {
                pop.IsOpen = true;
            }
        }

        private void popTanslateSingleConvert_MouseLeave(object sender, MouseEventArgs e)
        {

        }

        private void partTanslateSingleBtn_MouseLeave(object sender, MouseEventArgs e)
        {
            Console.WriteLine("partTanslateSingleBtn_MouseLeave");
            Button button = sender as Button;
            Popup pop = button.Tag as Popup;

            // The popup stays open if the pointer has moved onto it. PopupBorder_MouseLeave then
            // closes it when the pointer leaves the popup.
            if (!pop.IsMouseOver)
            {
                pop.IsOpen = false;
            }
        }

        private void PopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            Border border = sender as Border;
            PopupHoverEx pop = border.Tag as PopupHoverEx;
            if (pop != null)
            {
                // Tells the PopupHoverEx that the pointer is inside its content.
                pop.IsInPop = true;
            }
        }

        private void PopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            Border border = sender as Border;
            PopupHoverEx pop = border.Tag as PopupHoverEx;
            if (pop != null)
            {
                pop.IsInPop = false;
                pop.IsOpen = false;
            }
        }

        private void border_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            VoicesItem item = (sender as Border).DataContext as VoicesItem;
            if (item != null)
            {
                // Clicks on rows whose DataContext is not a VoicesItem are ignored.
                vm?.ClickVioceItemCommand?.Execute(item);
            }
        }

        private void Volume_LostMouseCapture(object sender, MouseEventArgs e)
        {
        }

        private void Volume_PreviewMouseUp(object sender, MouseButtonEventArgs e)
        {
            if (vm.HasSpeaker)
            {
                // On release of the volume slider, the popup's volume is written to the current
                // speaker, but only in speaker mode.
                vm.SpeakerVoiceVM.CurrentSpeakerInfo.Volume = vm.SpeakerVoiceVM.PopupVolume;
            }
        }

        private void btnSubtitleClose_Click(object sender, RoutedEventArgs e)
        {
            popSubtltleStyleSet.IsOpen = false;
        }

        private void Storyboard_Completed(object sender, EventArgs e)
        {
            vm?.MergeFailAnimationCommand.Execute(null);
        }

        private void BorderEx_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var border = (BorderEx)sender;
            if (!border.IsVisible)
            {
                // Only hiding the border triggers a refresh with false. Showing it does nothing
                // here.
                vm?.RefreshPartialAudioConvertVidib(false);
            }
        }

        private void partVoiceTypeSetBtn2_Click(object sender, RoutedEventArgs e)
        {

            if (popVoiceSet2.IsOpen)
            {
                popVoiceSet2.IsOpen = false;
            }
            else
            {
                popVoiceSet2.IsOpen = true;

                // This triple is built the same way in three handlers. With speakers, volume is 0,
                // voice is empty and the speaker comes from the line. Without speakers, the global
                // volume and voice are used and the speaker is empty.
                int volume = vm.HasSpeaker ? 0 : vm.Volume;
                string voice = vm.HasSpeaker ? "" : vm.CurrentVoicesItem?.voice ?? "";
                string speaker = vm.HasSpeaker ? vm.CurrentPreviewSubtitle?.Speaker : "";

                vm.SpeakerVoiceVM.RefreshSpeakerInfos(volume, voice, speaker);

                // After the refresh, the popup list is scrolled to its selected voice.
                listViewMultiSound2.ScrollIntoView(vm.SpeakerVoiceVM.PopupVoicesItem);
            }
        }

        private void partVoiceButton_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            var currensubtitle = btn.DataContext as VoiceSubtitleInfo;
            var otherInfo = currensubtitle.OtherSubtitleInfo as VoiceSubtitleInfo;

            Console.WriteLine("popSpeakers.IsOpen：" + popSpeakers.IsOpen);
            // Clicking the button of the speaker already shown closes the popup. Any other click
            // closes it and reopens it anchored below the clicked button, shifted 7 pixels right.
            if (popSpeakers.IsOpen && vm.CurrentSpeakerInfo.speaker == otherInfo.Speaker)
            {
                popSpeakers.IsOpen = false;
            }
            else
            {
                popSpeakers.IsOpen = false;
                vm.PopupSubtitleInfo = otherInfo;
                vm.PopupSubtitleInfo.IsLight = true;
                // May be null when no speaker matches the line's Speaker value.
                vm.CurrentSpeakerInfo = vm.SpeakerInfos.FirstOrDefault(o => o.speaker == otherInfo.Speaker);
                popSpeakers.PlacementTarget = btn;
                popSpeakers.Placement = PlacementMode.Bottom;
                popSpeakers.HorizontalOffset = 7;
                popSpeakers.IsOpen = true;
                partSpeakersList.ScrollIntoView(vm.CurrentSpeakerInfo);
            }
        }

        private void partSpeakerBtn2_Click(object sender, RoutedEventArgs e)
        {

            // Moves from the speaker list to the voice settings for the line chosen in
            // partVoiceButton_Click.
            popSpeakers.IsOpen = false;
            if (vm.PopupSubtitleInfo != null)
            {
                popVoiceSet2.IsOpen = true;
                VoiceSubtitleInfo current = vm.PopupSubtitleInfo;
                int volume = vm.HasSpeaker ? 0 : vm.Volume;
                string voice = vm.HasSpeaker ? "" : vm.CurrentVoicesItem?.voice ?? "";
                string speaker = vm.HasSpeaker ? current?.Speaker : "";

                vm.SpeakerVoiceVM.RefreshSpeakerInfos(volume, voice, speaker);

                listViewMultiSound2.ScrollIntoView(vm.SpeakerVoiceVM.PopupVoicesItem);
            }
        }

        private void partSpeakerBtn_Click(object sender, RoutedEventArgs e)
        {
            // Toggles the voice popup for the line currently previewed.
            if (popVoiceSet2.IsOpen)
            {
                popVoiceSet2.IsOpen = false;
            }
            else
            {
                popVoiceSet2.IsOpen = true;

                var current = vm.CurrentPreviewSubtitle;
                int volume = vm.HasSpeaker ? 0 : vm.Volume;
                string voice = vm.HasSpeaker ? "" : vm.CurrentVoicesItem?.voice ?? "";
                string speaker = vm.HasSpeaker ? current?.Speaker : "";

                vm.SpeakerVoiceVM.RefreshSpeakerInfos(volume, voice, speaker);

                listViewMultiSound2.ScrollIntoView(vm.SpeakerVoiceVM.PopupVoicesItem);
            }
        }

        private void popVoiceSet2_Opened(object sender, EventArgs e)
        {
            // The line in selectedPopSubtitle, or else the voice-type button, is highlighted while
            // the popup is open.
            if (selectedPopSubtitle != null)
            {
                selectedPopSubtitle.IsLight = true;
            }
            else
            {
                partVoiceTypeSetBtn2.IsLight = true;
            }
        }

        private void popVoiceSet2_Closed(object sender, EventArgs e)
        {
            // Stops any audition playback started from the popup before the highlight is removed.
            vm.Stop();
            if (selectedPopSubtitle != null)
            {
                selectedPopSubtitle.IsLight = false;
            }
            else
            {
                partVoiceTypeSetBtn2.IsLight = false;
            }
        }

        private void partSourceLangsBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var border = sender as Border;
            var lang = border.DataContext as TranslateLangInfo;
            // Selecting a language stores its code and closes the list.
            vm.CurrentSourceLang = lang.Code;
            popSourceLangs.IsOpen = false;
        }

        private void partTargetLangsBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var border = sender as Border;
            var lang = border.DataContext as TranslateLangInfo;
            vm.CurrentTargetLang = lang.Code;
            popTargetLangs.IsOpen = false;
        }

        private void popSourceLangs_Opened(object sender, EventArgs e)
        {
            var pop = sender as Popup;

            // On open, the list scrolls to the currently chosen language.
            partSourceLangsList.ScrollIntoView(vm.SourceLangs.Where(o => o.Code == vm.CurrentSourceLang).FirstOrDefault());
        }

        private void popTargetLangs_Opened(object sender, EventArgs e)
        {
            var pop = sender as Popup;

            partTargetLangsList.ScrollIntoView(vm.TargetLangs.Where(o => o.Code == vm.CurrentTargetLang).FirstOrDefault());
        }

        private void popSourceLangs_Closed(object sender, EventArgs e)
        {
            // Clearing the filter on close makes the next open show the full list.
            vm.SourceFilterText = "";
        }

        private void popTargetLangs_Closed(object sender, EventArgs e)
        {
            vm.TargetFilterText = "";
        }

        private void partVoiceButton_MouseEnter(object sender, MouseEventArgs e)
        {
            // While the pointer is over the button, StaysOpen is true so a click on the button
            // does not dismiss the popup before partVoiceButton_Click can toggle it.
            popSpeakers.StaysOpen = true;
        }

        private void partVoiceButton_MouseLeave(object sender, MouseEventArgs e)
        {
            popSpeakers.StaysOpen = false;
        }

        private void SubtitleSwitchPopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            SubtitleSwitchPopup.IsInPop = true;
        }

        private void SubtitleSwitchPopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            // Leaving the popup's content clears the hover flag and closes the popup.
            SubtitleSwitchPopup.IsInPop = false;
            SubtitleSwitchPopup.IsOpen = false;
        }
        private void btnAudioClose_Click(object sender, RoutedEventArgs e)
        {
            vm.ShowPartialAudioConvertBorder = false;
        }
        private void btnSpeakerClose_Click(object sender, RoutedEventArgs e)
        {
            popVoiceSet2.IsOpen = false;
        }

        private void partSpeakerCancel_Click(object sender, RoutedEventArgs e)
        {
            popVoiceSet2.IsOpen = false;
        }

        private void popSpeakers_Closed(object sender, EventArgs e)
        {
            // PopupSubtitleInfo is assigned in partVoiceButton_Click before this popup opens.
            vm.PopupSubtitleInfo.IsLight = false;
        }

        private void txtSubtitle_GotFocus(object sender, RoutedEventArgs e)
        {
            var box = sender as TextBox;
            VoiceSubtitleInfo info = null;

            // The two boxes are told apart by Name. The target box's DataContext is the original
            // line, so the tip is applied to its pair, as in txtTargetInpu_TextChanged.
            if (box.Name == "txtTargetEditSubtitle")
            {
                VoiceSubtitleInfo tempInfo = box.DataContext as VoiceSubtitleInfo;
                info = tempInfo?.OtherSubtitleInfo as VoiceSubtitleInfo;
            }
            else if (box.Name == "txtSourceEditSubtitle")
            {
                info = box.DataContext as VoiceSubtitleInfo;
            }

            if (info != null)
            {
                double duration = (info.EndTime - info.BeginTime) / 1000.0;
                int maxCount = (int)Math.Floor(duration * info.MaxTipInputLength); ;

                if (info.Text.Length > maxCount)
                {
                    info.InputTip = string.Format(LangEx.Get("InputTip"), maxCount);
                }
                else
                {
                    info.InputTip = "";
                }
            }
        }

        private void partSpeakerBtn_MouseEnter(object sender, MouseEventArgs e)
        {
            // Same role as partVoiceButton_MouseEnter, for popVoiceSet2.
            popVoiceSet2.StaysOpen = true;
        }

        private void partSpeakerBtn_MouseLeave(object sender, MouseEventArgs e)
        {
            popVoiceSet2.StaysOpen = false;
        }

        private void partlinkReocord_Click(object sender, RoutedEventArgs e)
        {
            vm.AITranslateVM?.RecordEnterCommand?.Execute(null);
        }

        private void SwitchPopup_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SubtitleSwitchPopup.IsOpen = false;
        }

        private void TranslateAudioPopup_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            TranslateAudioPopup.IsOpen = false;
        }

        private void Grid_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
        }

        private void speakerTitle_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var grid = sender as Grid;
            SpeakerInfo speaker = grid.DataContext as SpeakerInfo;
            if (speaker != null)
            {
                // A click on a speaker title that is already selected enters rename mode. It
                // focuses the TextBox held in Tag, selects its text, and stops the click from
                // going further.
                if (speaker.IsSelected)
                {
                    speaker.CanEdit = true;
                    TextBox txt = grid.Tag as TextBox;
                    txt.Focus();
                    txt.SelectAll();
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Holds the title as it was when editing began, so txtTitleEdit_LostFocus can restore it.
        /// </summary>
        string lastNonEmptyValue = null;
        private void txtTitleEdit_LostFocus(object sender, RoutedEventArgs e)
        {
            TextBox txb = sender as TextBox;
            SpeakerInfo speaker = txb.DataContext as SpeakerInfo;
            if (speaker != null)
            {
                speaker.CanEdit = false;
            }
            // A blank or whitespace-only title is reverted. For example, clearing "Speaker 1" to "
            // " restores "Speaker 1".
            if (string.IsNullOrEmpty(txb.Text.Trim()))
            {
                txb.Text = lastNonEmptyValue;
            }
        }

        private void txtTitleEdit_GotFocus(object sender, RoutedEventArgs e)
        {
            lastNonEmptyValue = (sender as TextBox).Text;
        }

        private void BorderExSuccess_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Runs on every visibility change of the success border, whether shown or hidden.
            vm.RefreshPartialAudioConvertVidib2();
        }

        private void popVoiceSet_Closed(object sender, EventArgs e)
        {
            // Stops playback whenever this popup closes.
            vm.Stop();
        }
    }
}
