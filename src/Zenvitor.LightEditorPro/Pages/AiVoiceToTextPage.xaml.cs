/*
 * Code-behind for the speech-to-text page; it forwards view events to an AIVoiceToTextViewModel
 * taken from DataContext when the page loads. Loaded stores that view model, hooks a window-wide
 * Ctrl+F handler and file drag-and-drop, and sorts history by updated_at, newest first. Unloaded
 * drops the DataContext and the window hook. Scroll handlers page data in: history loads more near
 * its bottom, and chat loads older messages at its top. Mouse-wheel events are re-raised on outer
 * elements, and a double-click flag stops the transcript box's lost-focus save from running during
 * the switch into editing.
 */
using Zenvitor.CommUtilities;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.ComponentModel;
using System.Collections.Generic;
using Zenvitor.LightEditorPro.Models;
using RecCloud.CustomControl.Controls;
using static Zenvitor.WPS.WPSInfoCollection;

namespace Zenvitor.LightEditorPro.Pages
{
    /// <summary>
    /// AiVoiceToTextPage.xaml 的交互逻辑
    /// </summary>
    public partial class AiVoiceToTextPage : Page
    {
        private AIVoiceToTextViewModel vm;
        // 保存滚动条
        ScrollViewer chatListScrollViewer;
        /// <summary>
        /// Cached on first history scroll so the visual tree is searched only once.
        /// </summary>
        ScrollViewer historyListScrollViewer;
        /// <summary>
        /// Set by the preview double-click handler and consumed by the next textbox_LostFocus,
        /// which then skips its save.
        /// </summary>
        bool isDoubleClick = false;
        public AiVoiceToTextPage()
        {
            InitializeComponent();

            this.Loaded += AiVoiceToTextPage_Loaded;
            this.Unloaded += AiVoiceToTextPage_Unloaded;
        }
        private void AiVoiceToTextPage_Unloaded(object sender, RoutedEventArgs e)
        {
            // Detaches the page's bindings from the view model once the page leaves the visual
            // tree.
            this.DataContext = null;

            // The main window outlives the page, so the handler must be removed or it keeps the
            // page referenced and keeps firing.
            Application.Current.MainWindow.PreviewKeyDown -= MainWindow_PreviewKeyDown;
        }

        private void AiVoiceToTextPage_Loaded(object sender, RoutedEventArgs e)
        {
            // Every handler below depends on vm; the host must have set DataContext before Loaded.
            vm = this.DataContext as AIVoiceToTextViewModel;
            // Seeds the column layout with the current width; later width changes arrive through
            // OnRenderSizeChanged.
            vm.UpdateColumnsBasedOnWindowWidth(this.ActualWidth);
            // Hooking the main window lets Ctrl+F work wherever focus sits in the window.
            Application.Current.MainWindow.PreviewKeyDown += MainWindow_PreviewKeyDown;

            partAddBorder.DragEnter += Flie_DragEnter;
            partAddBorder.Drop += Flie_Drop;
            //历史记录时间排序
            historyListView.Items.SortDescriptions.Add(new System.ComponentModel.SortDescription("AudioToTextItem.updated_at", System.ComponentModel.ListSortDirection.Descending));
        }

        /// <summary>
        /// Can run before Loaded assigns vm, hence the null-conditional call.
        /// </summary>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);

            // 在这里可以处理宽度变化事件
            vm?.UpdateColumnsBasedOnWindowWidth(sizeInfo.NewSize.Width);
        }

        private void MainWindow_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Runs only in the detail view (history collapsed) with a loaded source, and only for
            // exactly Ctrl+F; Ctrl+Shift+F has different Modifiers and falls through.
            if (vm.HistoryPageVisbility == System.Windows.Visibility.Collapsed && vm.HasSource && e.Key == Key.F && Keyboard.Modifiers == ModifierKeys.Control)
            {
                e.Handled = true;
                // The polished-text box is searched when the AI polish tab is selected, otherwise
                // the source transcript box.
                var txtObj = vm.CurrentAIVoiceToTextDetail.IsSelectAIPolish ? textbox : srcTxt;
                CommonFindAndReplaceWindow.ShowCommonFindAndReplaceWindow(txtObj);

                // clear find text and replace text
                txtObj.FindText = txtObj.ReplaceText = string.Empty;
                vm.CurrentAIVoiceToTextDetail.NotifySilent();
            }
        }

        private void Flie_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            // GetData yields null when the drop carries no file list; the next line turns that
            // into an empty list.
            String[] files = (String[])e.Data.GetData(DataFormats.FileDrop);
            var filePathList = (files ?? new String[0]).ToList();
            // Extensions are lowercased before lookup, so "Clip.MP4" is checked as ".mp4".
            var validPaths = filePathList.Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();
            // An empty list here makes OnFileDrop report a format failure.
            OnFileDrop(validPaths);            
        }

        private void Flie_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Copy is the only effect offered, and only for file-list drags.
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Login gate: when the view model requires login and the user isn't logged in, the login
        /// window is shown and the state is checked again; a user still logged out ends the import
        /// with no message. A logged-in user has their account info refreshed first. With two
        /// accepted files dropped, only the first is imported.
        /// </summary>
        private async void OnFileDrop(List<string> validPaths)
        {
            if (validPaths.Count > 0 && vm is not null)
            {
                if (vm.CheckLogin)
                {
                    if (!VipInfo.IsLogin)
                    {
                        Passport.Instance.ShowLoginWindow();
                    }
                    if (VipInfo.IsLogin)
                    {
                        await VipInfo.RefreshActiveInfo();
                    }
                    else
                        return;
                }
                vm.ImportFile(validPaths[0]);
            }
            else
            {
                vm.ImportFileFormatFail();
            }
        }

        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
        }
        private void MarkdownViewer_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // 检查事件是否已经被处理
            if (!e.Handled)
            {
                // Marking the tunnelling preview handled keeps the inner viewer from consuming the
                // wheel itself.
                e.Handled = true;

                // 创建一个新的 RoutedEventArgs 副本
                var newEventArgs = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta);
                // The copy is a bubbling MouseWheel, not PreviewMouseWheel, so raising it does not
                // re-enter this handler.
                newEventArgs.RoutedEvent = UIElement.MouseWheelEvent;
                newEventArgs.Source = sender;

                // 手动触发事件
                MarkdownViewer.RaiseEvent(newEventArgs);
            }
        }

        private void textbox_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            vm.CurrentAIVoiceToTextDetail.EditBtnCommand.Execute(null);
        }
        private void historyPageScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (historyListScrollViewer is null)
            {
                historyListScrollViewer = FindScrollViewer(historyListView);
            }
            // Loads the next page once within 50 px of the bottom: with ScrollableHeight 800, an
            // offset of 760 (>= 750) triggers it. The offset > 0 test keeps an unscrolled list
            // from triggering.
            if (historyListScrollViewer != null && historyListScrollViewer.VerticalOffset > 0 && historyListScrollViewer.VerticalOffset >= historyListScrollViewer.ScrollableHeight - 50)
            {
                if (vm is not null)
                {
                    vm.LoadHistoryData(true, vm.RecordFilterText);
                }
            }
            // The view model sets this flag when the list should jump to the top; clearing it
            // makes the jump happen once.
            if (vm.shouldResetScrollPosition)
            {
                historyListScrollViewer.ScrollToVerticalOffset(0);
                vm.shouldResetScrollPosition = false; // 重置标志
            }
        }

        private void chatListView_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (MainScrollViewer is null)
            {
                MainScrollViewer = FindScrollViewer(chatListView);
            }
            // Reaching the very top of the chat asks the detail model for older messages.
            if (MainScrollViewer is not null && MainScrollViewer.VerticalOffset == 0 && vm is not null)
            {
                if (vm.CurrentAIVoiceToTextDetail is not null) vm.CurrentAIVoiceToTextDetail.LoadMoreChatMessages();
            }
        }

        private void TextBlock_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (chatListView != null && chatListView.Items.Count > 0)
            {
                // While isLoading is set, the view is not pulled to the last message.
                if (!vm.isLoading)
                {
                    chatListView.ScrollIntoView(chatListView.Items[chatListView.Items.Count - 1]);
                    MainScrollViewer.ScrollToEnd();
                }
            }
        }
        /// <summary>
        /// Depth-first and pre-order: returns d itself if it is a ScrollViewer, else the first
        /// match along the earliest child branch, or null when none exists.
        /// </summary>
        private ScrollViewer FindScrollViewer(DependencyObject d)
        {
            // 如果当前对象是一个 ScrollViewer，返回它
            if (d is ScrollViewer)
            {
                return d as ScrollViewer;
            }

            // 递归查找子节点
            int childCount = VisualTreeHelper.GetChildrenCount(d);
            for (int i = 0; i < childCount; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(d, i);
                ScrollViewer result = FindScrollViewer(child);
                if (result != null)
                {
                    return result;
                }
            }

            // 如果没有找到，返回 null
            return null;
        }

        private void btnExport_Click(object sender, RoutedEventArgs e)
        {
            var sendor = sender as Button;
            var item = new Dictionary<string, string>
                    {{"event_name", "button_click" },
                     {"button_name", "click_download" },

                        {"page_name", "speech-to-text" },
                    };
            BehaviorStatistics.RealTimeSetDataNew(item);

            // Closing and clearing PlacementTarget before setting the new one makes the popup
            // re-anchor to the clicked button when it reopens.
            this.SingerExport.IsOpen = false;
            this.SingerExport.PlacementTarget = null;
            this.SingerExport.PlacementTarget = sendor;
            // Tag carries the clicked button's data item to the popup's content.
            this.SingerExport.Tag = sendor.DataContext;
            this.SingerExport.IsOpen = true;
            vm.CurrentAIVoiceToTextDetail.IsChoosingPopup = true;
            this.SingerExport.IsOpen = true;
            e.Handled = true;
        }

        private void CancelExport_Click(object sender, RoutedEventArgs e)
        {
            // Clears the choosing flag set by btnExport_Click along with closing the per-item
            // popup.
            vm.CurrentAIVoiceToTextDetail.IsChoosingPopup = false;
            popupItemExport.IsOpen = false;
        }
        private void MarkdownViewerEx_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // 检查事件是否已经被处理
            if (!e.Handled)
            {
                e.Handled = true;

                // 创建一个新的 RoutedEventArgs 副本
                var newEventArgs = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta);
                newEventArgs.RoutedEvent = UIElement.MouseWheelEvent;
                newEventArgs.Source = sender;

                // 手动触发事件
                MainScrollViewer.RaiseEvent(newEventArgs);
            }
        }

        private void derivedBtn_Click(object sender, RoutedEventArgs e)
        {
            var sendor = sender as Button;
            // Close, clear and re-anchor so the per-item popup opens at the item whose button was
            // clicked.
            popupItemExport.IsOpen = false;
            popupItemExport.PlacementTarget = null;
            popupItemExport.PlacementTarget = sendor;
            popupItemExport.Tag = sendor.DataContext;
            popupItemExport.IsOpen = true;
            vm.IsItemChoosingPopup = true;
            e.Handled = true;
        }

        private void input_KeyDown(object sender, KeyEventArgs e)
        {
            var textBox = sender as TextBox;
            // A disabled box swallows keys so Enter cannot send from it.
            if (textBox != null && !textBox.IsEnabled)
            {
                e.Handled = true;  // 阻止每条记录内部的 TextBox 响应 Enter 键
                return;
            }

            // 检查是否按下 Enter 键
            if (e.Key == Key.Return)
            {
                // 检查 Shift + Enter 或 Ctrl + Enter 是否被按下
                if (Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) || Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
                {
                    // 处理换行操作
                    if (textBox != null)
                    {
                        // 在光标位置插入回车符
                        int caretIndex = textBox.CaretIndex;
                        // Setting Text resets the caret, so the caret is restored afterwards: with
                        // "hello world" and caret 5 the text becomes "hello\n world" and the caret
                        // lands at 6.
                        textBox.Text = textBox.Text.Insert(caretIndex, "\n");
                        textBox.CaretIndex = caretIndex + 1;  // 光标位置向后移动一个字符
                        // 标记事件已处理，防止默认处理
                        e.Handled = true;
                    }
                }
                else
                {
                    // Plain Enter sends the message instead of inserting a newline.
                    if (vm is not null && vm.CurrentAIVoiceToTextDetail.MessageEnterSendCommand != null)
                    {
                        vm.CurrentAIVoiceToTextDetail.MessageEnterSendCommand.Execute(null);
                        // 标记事件已处理，防止默认处理
                        e.Handled = true;
                    }
                }
            }

            // Paste is done by hand so the bound UserText and the box hold the same text.
            if (e.Key == Key.V && Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
            {
                if (textBox != null)
                {
                    string textFromClipboard = Clipboard.GetText();

                    // 获取当前光标位置
                    int caretIndex = textBox.SelectionStart;

                    // 将剪切板中的文本插入到光标位置
                    vm.CurrentAIVoiceToTextDetail.UserText = textBox.Text.Remove(caretIndex, textBox.SelectionLength).Insert(caretIndex, textFromClipboard);
                    // Example: text "abcdef", selection start 2, length 2, clipboard "XY" gives
                    // "abXYef" with the caret at 4; the caret is capped at 500.
                    textBox.Text = vm.CurrentAIVoiceToTextDetail.UserText;

                    // 移动光标到插入的文本之后，并确保光标位置不超过文本长度
                    textBox.CaretIndex = Math.Min(caretIndex + textFromClipboard.Length, 500);

                    // 标记事件已处理
                    e.Handled = true;
                }
            }
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            // Stops the click from bubbling to handlers on parent elements.
            e.Handled = true;
        }
        private void btnTranslate_Click(object sender, RoutedEventArgs e)
        {
            var item = new Dictionary<string, string>
                    {{"event_name", "button_click" },
                     {"button_name", "click_trans" },

                        {"page_name", "speech-to-text" },
                    };
            BehaviorStatistics.RealTimeSetDataNew(item);

            popTranslate.IsOpen = true;
            // Reloads the translation view model's info each time the popup opens.
            vm.TranslateVM.RefreshInfos();
        }

        private void TipTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                // The key is left unhandled, so the box still receives Enter.
                vm.SearchCommand.Execute(null);
            }
        }

        private void textbox_LostFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Skips exactly one lost-focus event, the one caused by ClearFocus in the double-click
            // handler.
            if(isDoubleClick) 
            {
                isDoubleClick = false;
                return;
            }
            // Outside edit mode, losing focus runs the lost-focus command and then ModifyCommand,
            // in that order.
            if (vm.HasSource && !vm.CurrentAIVoiceToTextDetail.IsEditBtn)
            {
                vm.CurrentAIVoiceToTextDetail.TextBoxLostFocusCommand.Execute(null);
                vm.CurrentAIVoiceToTextDetail.ModifyCommand.Execute(null);
            }
        }
        private void txtInputName_KeyDown(object sender, KeyEventArgs e)
        {
            //回车失去焦点
            if (e.Key == Key.Return)
            {
                // Enter ends name editing by clearing focus, which lets the box's lost-focus
                // handling run.
                System.Windows.Input.Keyboard.ClearFocus();
            }
        }

        private void border_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            //若非点击输入框，则false

            TextBox textBoxInput = Xceed.Wpf.Toolkit.Core.Utilities.VisualTreeHelperEx.FindDescendantByName(sender as Border, "txtInputName") as TextBox;
            if (textBoxInput != null)
            {
                // A click anywhere in the border except on the focused name box ends editing and
                // is consumed.
                if (e.Source != textBoxInput && textBoxInput.IsKeyboardFocused)
                {
                    System.Windows.Input.Keyboard.ClearFocus();
                    e.Handled = true;
                }
            }
        }

        private void ImageButton_Click(object sender, RoutedEventArgs e)
        {
            vm.CurrentAIVoiceToTextDetail.IsHotIssueVisible = false;
        }

        private void ImageButton_Click_1(object sender, RoutedEventArgs e)
        {
            // Button form of the Ctrl+F path, without its visibility and source checks.
            var txtObj = vm.CurrentAIVoiceToTextDetail.IsSelectAIPolish ? textbox : srcTxt;
            CommonFindAndReplaceWindow.ShowCommonFindAndReplaceWindow(txtObj);

            // clear find text and replace text
            txtObj.FindText = txtObj.ReplaceText = string.Empty;
            vm.CurrentAIVoiceToTextDetail.NotifySilent();
        }

        private void Edit_Click(object sender, RoutedEventArgs e)
        {
            var txtObj = vm.CurrentAIVoiceToTextDetail.IsSelectAIPolish ? textbox : srcTxt;
            System.Windows.Input.Keyboard.Focus(txtObj);
        }

        private void textbox_PreviewMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // The flag must be set before ClearFocus below, because that call raises the LostFocus
            // that textbox_LostFocus has to skip.
            isDoubleClick = true;
            var txtObj = vm.CurrentAIVoiceToTextDetail.IsSelectAIPolish ? textbox : srcTxt;
            System.Windows.Input.Keyboard.ClearFocus();
            // Makes the chosen box editable, then focuses it again so typing goes to it.
            vm.CurrentAIVoiceToTextDetail.IsReadableOnly = false;
            System.Windows.Input.Keyboard.Focus(txtObj);
        }
    }
}
