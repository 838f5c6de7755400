/*
 * Code-behind for a subtitle translation view. It imports a dropped video file, opens find/replace
 * on Ctrl+F, selects and scrolls to the line at a playback position, shows per-line length tips,
 * and runs the language-picker and hover popups. The view model is taken from DataContext on
 * Loaded, and every handler that uses it relies on Loaded having run first. The TextChanged
 * handlers set change flags. A lost-focus handler reads those flags after a short delay, using the
 * hovered line recorded by MouseEnter and MouseLeave, and only then sends edits to the server.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.Media.Editing.Model;
using Zenvitor.Utils.WinAPI;
using RecCloud.WebServer.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Reactive;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// TextTranslateView.xaml 的交互逻辑
    /// </summary>
    public partial class TextTranslateView : UserControl
    {
        /// <summary>
        /// Null until Loaded assigns it from DataContext.
        /// </summary>
        TextTranslateViewModel vm;
        /// <summary>
        /// Line whose text box is under the pointer, or null. MouseEnter and MouseLeave maintain
        /// it, and the delayed lost-focus check reads it.
        /// </summary>
        SubtitleInfo hoveredSubtitleInfo;
        VoiceSubtitleInfo selectedPopSubtitle = null;

        public TextTranslateView()
        {
            InitializeComponent();
            // Window and drop hooks are attached on Loaded and detached on Unloaded, so they are
            // active only while the view is shown.
            Loaded += VideoTranslateView_Loaded;
            Unloaded += VideoTranslateView_Unloaded;
        }

        private void VideoTranslateView_Unloaded(object sender, RoutedEventArgs e)
        {
            // The main window outlives this view, so this must undo exactly the subscription made
            // in Loaded, or Ctrl+F would still reach a view that is gone.
            Application.Current.MainWindow.PreviewKeyDown -= MainWindow_PreviewKeyDown;
            this.partAddBorder.DragEnter -= new DragEventHandler(this.Flie_DragEnter);
            this.partAddBorder.Drop -= new DragEventHandler(this.Flie_Drop);
        }

        private void VideoTranslateView_Loaded(object sender, RoutedEventArgs e)
        {
            vm = DataContext as TextTranslateViewModel;
            // Gives the view model a reference back to this control.
            vm.HostControl = this;
            this.partAddBorder.DragEnter += new DragEventHandler(this.Flie_DragEnter);
            this.partAddBorder.Drop += new DragEventHandler(this.Flie_Drop);

            // A Preview event on the window tunnels down before the focused control sees the key,
            // so Ctrl+F is caught even while a subtitle text box has focus.
            Application.Current.MainWindow.PreviewKeyDown += MainWindow_PreviewKeyDown;
        }

        private void MainWindow_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Modifiers must equal Control alone, so Ctrl+Shift+F does not match.
            if (e.Key == Key.F && Keyboard.Modifiers == ModifierKeys.Control)
            {
                if (vm.HasSubtitle)
                {
                    vm.FindReplaceCommand.Execute(null);
                }
            }
        }


        //file drag drop event
        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Only the data kind is checked here, not the extension; filtering happens on
                // drop.
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }

        //file drop event
        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            // GetData can return null, which the next step replaces with an empty array.
            string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);

            // Validate the files adn keep only the valid ones
            var validPaths = (files ?? new string[0]).ToList().Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            // Extensions are lowercased before the lookup in OperateHelper.VideoFormats, so
            // "clip.MP4" is tested as ".mp4".
            OnFileDrop(validPaths);
        }


        private void OnFileDrop(List<string> validPaths)
        {
            // Only the first valid path is imported and extra files are ignored. An empty list
            // reports a format failure.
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
        /// progress is in seconds and subtitle times are in milliseconds. For example, 12.5 becomes
        /// 12500, which matches a line spanning 12000 to 13000. The end is exclusive, so a line
        /// ending at 12500 does not match, and the first of any overlapping lines wins.
        /// </summary>
        public void ScrollToItem(double progress)
        {
            var list = vm.SubtitleList.ToList();
            var cur = list.Where(o => o.BeginTime <= progress * 1000 && o.EndTime > progress * 1000).FirstOrDefault();
            if (cur != null)
            {
                // Invoke runs the selection and scroll on the UI thread, so this can be called
                // from any thread.
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // Clearing every other selection leaves only the current line selected.
                    vm.SubtitleList.Where(o => o.IsSelected == true).ToList().ForEach(o => o.IsSelected = false);
                    cur.IsSelected = true;
                    partSubtitleList.ScrollIntoView(cur);
                });
            }
        }

        private void ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        private void partBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var bor = sender as Border;
            // Plays the line bound to the clicked border.
            vm.PlayCommand.Execute(bor.DataContext);
        }


        /// <summary>
        /// Set by the TextChanged handlers and cleared by the delayed lost-focus handler when it
        /// sends that side to the server.
        /// </summary>
        bool hasSourceChanged = false;
        bool hasTargetChanged = false;
        bool hasSourceSubstring = false;
        bool hasTargetSubstring = false;
        private void partListStyles_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (sender is ListBox)
            {

                // Forwards the wheel to the outer scroll viewer so the inner list does not swallow
                // it. Delta is an int, so a standard 120 notch moves 40 pixels. It is subtracted
                // because a positive delta means wheel up.
                OuterScrollViewer.ScrollToVerticalOffset(OuterScrollViewer.VerticalOffset - e.Delta / 3);
                e.Handled = true;
            }
        }
        private void txtSubtitle_MouseEnter(object sender, MouseEventArgs e)
        {
            var t = sender as TextBox;
            // Recorded so the delayed lost-focus check can tell whether the pointer moved to the
            // paired box of the same line.
            hoveredSubtitleInfo = t.DataContext as SubtitleInfo;
        }

        private void txtInputSubtitle_MouseLeave(object sender, MouseEventArgs e)
        {
            hoveredSubtitleInfo = null;
        }

        private void txtInput_LostFocus(object sender, RoutedEventArgs e)
        {
            var t = sender as TextBox;
            var subtitleInfo = t.DataContext as SubtitleInfo;
            // The wait runs on a pool thread so the UI is not blocked. The check itself then runs
            // back on the dispatcher.
            Task.Run(() =>
            {
                Thread.Sleep(100);
                Application.Current.Dispatcher.Invoke(() =>
                {
                    // Runs 100 ms after focus leaves, so a MouseEnter on another text box of the
                    // same line pair has time to set hoveredSubtitleInfo. Edit state is cleared and
                    // pending changes are sent only when the pointer is over nothing, or over a
                    // line that is neither this one nor its paired original or translation. Moving
                    // between the two boxes of one pair therefore keeps the edit session open.
                    if (hoveredSubtitleInfo == null || hoveredSubtitleInfo == null || (hoveredSubtitleInfo != subtitleInfo && hoveredSubtitleInfo.OtherSubtitleInfo != subtitleInfo && hoveredSubtitleInfo != subtitleInfo.OtherSubtitleInfo))
                    {
                        vm?.SetEditState(null);
                        vm?.SetPreviewEditState(null);

                        // Each flag is reset before its send, and the original and translation are
                        // sent separately, only for the side that changed.
                        if (hasSourceChanged)
                        {
                            hasSourceChanged = false;
                            vm?.UpdateSubtitleToServer(SubtitleType.Origin);
                        }

                        if (hasTargetChanged)
                        {
                            hasTargetChanged = false;
                            vm?.UpdateSubtitleToServer(SubtitleType.Translation);
                        }
                    }
                });
            });
        }

        private void sld_LostMouseCapture(object sender, MouseEventArgs e)
        {
            if (vm != null)
            {
                // Losing mouse capture ends a slider drag, so the cache is refreshed and the style
                // is sent once per drag rather than on every value step.
                vm.SetCacheAss(true);
                vm.UpdateSubtitleStyleToServer();
            }
        }

        private void txtSourceInpu_TextChanged(object sender, TextChangedEventArgs e)
        {
            var t = sender as TextBox;
            var s = t.DataContext as VoiceSubtitleInfo;


            // The limit scales with duration. A 2500 ms line with MaxTipInputLength 10 allows
            // floor(2.5 × 10) = 25 characters, so 26 characters shows the tip.
            double time = (s.EndTime - s.BeginTime) / 1000.0;
            int maxLength = (int)Math.Floor(time * s.MaxTipInputLength);
            if (s.Text.Length > maxLength)
            {
                s.InputTip = string.Format(Zenvitor.LightEditorPro.Localization.LangEx.Get("InputTip"), maxLength);
            }
            else
            {
                s.InputTip = "";
            }

            // The change is only cached and flagged here; it reaches the server when focus leaves
            // the pair.
            vm.SetCacheAss(s);
            hasSourceChanged = true;
        }

        private void txtTargetInpu_TextChanged(object sender, TextChangedEventArgs e)
        {
            var t = sender as TextBox;
            var s = t.DataContext as VoiceSubtitleInfo;

            // The target box is bound to the source item, so the length tip is computed on its
            // paired OtherSubtitleInfo.
            var other = s?.OtherSubtitleInfo as VoiceSubtitleInfo;
            if (other != null)
            {

                double time = (other.EndTime - other.BeginTime) / 1000.0;
                int maxLength = (int)Math.Floor(time * other.MaxTipInputLength);
                if (other.Text.Length > maxLength)
                {
                    other.InputTip = string.Format(Zenvitor.LightEditorPro.Localization.LangEx.Get("InputTip"), maxLength);
                }
                else
                {
                    other.InputTip = "";
                }
                // The cache update is passed the bound item s, not the paired one.
                vm.SetCacheAss(s);
            }
            // Set even when there is no paired item, so lost focus still sends the translation.
            hasTargetChanged = true;
        }
        

        private void partTanslateSingleBtn_MouseMove(object sender, MouseEventArgs e)
        {
            Console.WriteLine("partTanslateSingleBtn_MouseMove");
            var t = sender as Button;
            // The popup to open is stored in the button's Tag.
            var pop = t.Tag as Popup;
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
            var t = sender as Button;
            var pop = t.Tag as Popup;
            // Stays open while the pointer has moved from the button into the popup itself.
            if (!pop.IsMouseOver)
            {
                pop.IsOpen = false;
            }

        }

        private void PopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            var b = sender as Border;
            var pop = b.Tag as PopupHoverEx;
            if (pop != null)
            {
                // IsInPop marks the pointer as inside the popup; leaving clears it and closes the
                // popup.
                pop.IsInPop = true;
            }
        }

        private void PopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            var b = sender as Border;
            var pop = b.Tag as PopupHoverEx;
            if (pop != null)
            {
                pop.IsInPop = false;
                pop.IsOpen = false;
            }
        }

        private void btnSubtitleClose_Click(object sender, RoutedEventArgs e)
        {
            popSubtltleStyleSet.IsOpen = false;
        }

        private void partSourceLangsBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var bor = sender as Border;
            var model = bor.DataContext as TranslateLangInfo;
            // Writes the chosen code to the view model and closes the picker.
            vm.CurrentSourceLang = model.Code;
            popSourceLangs.IsOpen = false;
        }

        private void partTargetLangsBorder_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var bor = sender as Border;
            var model = bor.DataContext as TranslateLangInfo;
            vm.CurrentTargetLang = model.Code;
            popTargetLangs.IsOpen = false;
        }

        private void popSourceLangs_Opened(object sender, EventArgs e)
        {
            var popup = sender as Popup;
            // Scrolls to the current language on open. FirstOrDefault gives null when the current
            // code is not in the list.
            partSourceLangsList.ScrollIntoView(vm.SourceLangs.Where(o => o.Code == vm.CurrentSourceLang).FirstOrDefault());
        }

        private void popTargetLangs_Opened(object sender, EventArgs e)
        {
            var popup = sender as Popup;
            partTargetLangsList.ScrollIntoView(vm.TargetLangs.Where(o => o.Code == vm.CurrentTargetLang).FirstOrDefault());
        }

        private void popSourceLangs_Closed(object sender, EventArgs e)
        {
            // Clearing the filter on close means the next open shows the full list.
            vm.SourceFilterText = "";
        }

        private void popTargetLangs_Closed(object sender, EventArgs e)
        {
            vm.TargetFilterText = "";
        }

        private void SubtitleSwitchPopupBorder_MouseEnter(object sender, MouseEventArgs e)
        {
            // Same hover pattern as PopupBorder_MouseEnter, for the fixed subtitle switch popup.
            SubtitleSwitchPopup.IsInPop = true;
        }

        private void SubtitleSwitchPopupBorder_MouseLeave(object sender, MouseEventArgs e)
        {
            SubtitleSwitchPopup.IsInPop = false;
            SubtitleSwitchPopup.IsOpen = false;
        }

        private void txtSubtitle_GotFocus(object sender, RoutedEventArgs e)
        {
            var txtBox = sender as TextBox;
            VoiceSubtitleInfo s = null;
            // Boxes are told apart by Name. The target box is bound to the source item, so its tip
            // uses the paired item, and any other name leaves s null so nothing changes.
            if (txtBox.Name == "txtTargetEditSubtitle")
            {
                s = (txtBox.DataContext as VoiceSubtitleInfo)?.OtherSubtitleInfo as VoiceSubtitleInfo;
            }
            else if (txtBox.Name == "txtSourceEditSubtitle")
            {
                s = txtBox.DataContext as VoiceSubtitleInfo;
            }

            if (s!=null)
            {

                // Same limit as the TextChanged handlers, recomputed on focus so the tip shows
                // before any typing.
                double time = (s.EndTime - s.BeginTime) / 1000.0;
                int maxLength = (int)Math.Floor(time * s.MaxTipInputLength);
                if (s.Text.Length > maxLength)
                {
                    s.InputTip = string.Format(Zenvitor.LightEditorPro.Localization.LangEx.Get("InputTip"), maxLength);
                }
                else
                {
                    s.InputTip = "";
                }
            }
            
        }

        private void partlinkReocord_Click(object sender, RoutedEventArgs e)
        {
            // Runs only when both the AI translate view model and its command exist.
            if(vm.AITranslateVM!=null && vm.AITranslateVM.RecordEnterCommand!=null)
            {
                vm.AITranslateVM.RecordEnterCommand.Execute(null);
            }
        }

        private void SwitchPopup_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Clicking inside the switch popup closes it.
            SubtitleSwitchPopup.IsOpen = false;
        }
    }
}
