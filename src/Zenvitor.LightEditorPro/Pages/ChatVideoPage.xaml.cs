/*
 * Code-behind for a WPF page that takes its ChatVideoViewModel from DataContext once loaded and
 * accepts dropped video files, forwarding the first one to the view model after an optional login
 * check. It sorts the chat list by Time, finds the list's inner ScrollViewer, and scrolls it to
 * the end whenever an item grid changes size. Mouse wheel events from embedded markdown viewers
 * are re-raised on outer scroll viewers. In the input box, plain Enter sends, Shift or Ctrl with
 * Enter inserts a newline, and paste is rewritten. Clicking a chat item seeks the video player to
 * that item's start.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro.Models;
using ChatVideoModel = Zenvitor.LightEditorPro.Models.ChatVideoModel;
using Zenvitor.LightEditorPro.ViewModels.Operate.ChatVideoViewModels;

namespace Zenvitor.LightEditorPro.Pages
{
    /// <summary>
    /// ChatVideoPage.xaml 的交互逻辑
    /// </summary>
    public partial class ChatVideoPage : Page
    {
        /// <summary>
        /// Assigned on Loaded and stays null when DataContext is not a ChatVideoViewModel.
        /// </summary>
        private ChatVideoViewModel vm;
        private ScrollViewer chatListScrollViewer;
        private ScrollViewer polishingScrollViewer;
        public ChatVideoPage()
        {
            InitializeComponent();
            Loaded += ChatVideoPage_Loaded;
        }

        private void ChatVideoPage_Loaded(object sender, RoutedEventArgs e)
        {
            // Read here rather than in the constructor, because an inherited DataContext is only
            // available once the page is in the visual tree.
            vm = DataContext as ChatVideoViewModel;
            partAddBorder.DragEnter += PartAddBorder_DragEnter;
            partAddBorder.Drop += PartAddBorder_Drop;

            InitializeChatListView();
            
        }

        #region DragDrop Event Methods
        private void PartAddBorder_Drop(object sender, DragEventArgs e)
        {
            e.Handled = true;
            string[] files = (string[])e.Data.GetData(DataFormats.FileDrop);
            // Keeps only paths whose lowercased extension is in VideoFormats, so "clip.MP4" is
            // tested as ".mp4"; a drop with no file data becomes an empty list and ends in
            // ImportFileFormatFail.
            var validPaths = (files ?? new string[0]).ToList()
                .Where(o => OperateHelper.VideoFormats.Contains(System.IO.Path.GetExtension(o).ToLower())).ToList();

            OnFileDrop(validPaths);
        }

        // 处理拖拽进入窗口的事件
        private void PartAddBorder_DragEnter(object sender, DragEventArgs e)
        {
            if (e.Data.GetDataPresent(DataFormats.FileDrop))
            {
                // Only sets the cursor feedback; the actual extension filter runs on drop.
                e.Effects = DragDropEffects.Copy;
            }
            else
            {
                e.Effects = DragDropEffects.None;
            }
            e.Handled = true;
        }
        #endregion

        #region File Drag Methods
        /// <summary>
        /// Only the first valid path is imported, even when several are dropped.
        /// </summary>
        private async void OnFileDrop(List<string> validPaths)
        {
            if (validPaths.Count > 0 && vm != null)
            {
                if (this.vm.CheckLogin)
                {
                    if (!VipInfo.IsLogin)
                    {
                        // IsLogin is checked again after this call; if it is still false, the
                        // method returns without importing.
                        Zenvitor.CommUtilities.Native.Passport.Passport.Instance.ShowLoginWindow(false, false, false);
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
        #endregion

        #region ChatListView-AutoScroll
        private void InitializeChatListView()
        {
            // Sorts the view ascending by each item's Time property, so display order does not
            // depend on insertion order.
            chatListView.Items.SortDescriptions.Add(new System.ComponentModel.SortDescription("Time", System.ComponentModel.ListSortDirection.Ascending));
            // The ScrollViewer lives in the list's template, so it is searched after loading; if
            // none is found, the later scroll calls do nothing.
            chatListScrollViewer = FindScrollViewer(chatListView);
        }
        #endregion

        #region Grid-Click-Seek-Video
        private void Grid_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            var item = sender as Grid;
            if (item?.DataContext is ChatVideoModel.JsonParsingData chatItem)
            {
                // 通过视频播放控件进行跳转
                video.Seek(chatItem.start);
            }
        }
        #endregion


        #region View&MouseWheel Event
        /// <summary>
        /// Depth-first search that returns d itself if it is a ScrollViewer, otherwise the first
        /// one found in child order, or null.
        /// </summary>
        ScrollViewer FindScrollViewer(DependencyObject d)
        {
            if (d is ScrollViewer) return d as ScrollViewer;

            for (var i = 0; i < VisualTreeHelper.GetChildrenCount(d); i++)
            {
                var sw = FindScrollViewer(VisualTreeHelper.GetChild(d, i));
                if (sw != null) return sw;
            }

            return null;
        }


        /// <summary>
        /// Marking the original event handled stops the inner viewer from consuming the wheel; a
        /// copy is raised as MouseWheel on the target instead. With a null target the wheel input
        /// is simply discarded.
        /// </summary>
        private void HandlePreviewMouseWheel(object sender, MouseWheelEventArgs e, ScrollViewer targetScrollViewer)
        {
            if (!e.Handled)
            {
                e.Handled = true;
                var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
                {
                    RoutedEvent = MouseWheelEvent,
                    Source = sender
                };
                targetScrollViewer?.RaiseEvent(eventArg);
            }
        }

        private void MardownViewerEx_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            HandlePreviewMouseWheel(sender, e, chatListScrollViewer);
        }

        private void MardownViewerEx_polishingPreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Targets the ScrollViewer named in XAML, not the polishingScrollViewer field.
            HandlePreviewMouseWheel(sender, e, polishingTextScrollViewer);
        }
        #endregion

        #region ScrollViewer-ScrollToEnd-Controller
        private void ScrollViewerToEnd(ScrollViewer scrollViewer, bool condition = true)
        {
            if(scrollViewer != null & condition)
            {
                scrollViewer.ScrollToEnd();
            }
        }
        #endregion

        #region 实时滚动ListView
        private void Grid_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // A null chatListView makes the comparison false, so nothing scrolls; an empty list is
            // not scrolled either.
            ScrollViewerToEnd(chatListScrollViewer, chatListView?.Items.Count > 0);
        }

        private void polishingTextScrollViewer_Loaded(object sender, RoutedEventArgs e)
        {
            ScrollViewerToEnd(polishingTextScrollViewer, true);
        }

        #endregion

        #region InputText KeyDown Control Method
        private void input_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            var textBox = sender as TextBox;
            // Swallows every key on a disabled box so no characters get in.
            if (textBox != null && !textBox.IsEnabled)
            {
                e.Handled = true; // 阻止事件传递，字符将不会被输入
                return;
            }

            if (e.Key == Key.Return)
            {
                // The newline is inserted by hand: with the caret at 5, "\n" goes in at index 5
                // and the caret moves to 6; any selection is left in the text.
                if (Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) || Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
                {
                    if (textBox != null)
                    {
                        int caretIndex = textBox.CaretIndex;
                        textBox.Text = textBox.Text.Insert(caretIndex, "\n");
                        textBox.CaretIndex = caretIndex + 1;

                        // 阻止事件的传递，防止在 TextBox 中触发换行符
                        e.Handled = true;
                    }
                }else if (vm != null && vm.CurrentChatVideoDetail.MessageEnterSendCommand != null)
                {
                    // Plain Enter sends the message instead of adding a line break.
                    vm.CurrentChatVideoDetail.MessageEnterSendCommand.Execute(null);
                    e.Handled = true; // 确保不添加换行符
                }
            }

            // Paste replaces the selection and writes the result to the view model first. With
            // "hello world", "world" selected (start 6, length 5) and clipboard "there", UserText
            // becomes "hello there" and the caret lands at 11.
            if (e.Key == Key.V && Keyboard.Modifiers.HasFlag(ModifierKeys.Control))
            {
                if (textBox != null)
                {
                    string clipboardText = Clipboard.GetText();
                    int caretIndex = textBox.SelectionStart;
                    vm.CurrentChatVideoDetail.UserText = textBox.Text.Remove(caretIndex, textBox.SelectionLength).Insert(caretIndex, clipboardText);
                    textBox.Text = vm.CurrentChatVideoDetail.UserText;
                    textBox.CaretIndex = Math.Min(caretIndex + clipboardText.Length, 500); // 确保光标不超过最大长度
                    e.Handled = true; // 阻止默认行为
                }
            }
        }
        #endregion

        #region HotIssue Events
        private void ImageButton_Click(object sender, RoutedEventArgs e)
        {
            // Hides the hot-issue panel on the current chat.
            vm.CurrentChatVideoDetail.IsHotIssueVisible = false;
        }
        #endregion

        #region ListItem Mouse Event
        private void HistoryItem_PreviewLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // While a chat is in progress, clicking any history item other than the current one is
            // blocked with a warning; clicking the current one passes through.
            if (vm.CurrentChatVideoDetail != null && vm.CurrentChatVideoDetail.IsProgressVisibility == Visibility.Visible)
            {
                var body = (sender as Border).DataContext;
                if (body != vm.CurrentChatVideoDetail)
                {
                    vm.CurrentChatVideoDetail.MaxSelectionLimitedCommandImp(Lang.Get("RetryWarning"));
                    e.Handled = true;
                }
            }
        }
        #endregion
    }
}
