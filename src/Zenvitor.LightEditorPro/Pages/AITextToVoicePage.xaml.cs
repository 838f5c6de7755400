/*
 * Code-behind for a WPF page that turns typed text into voice in two tabs, a single-speaker one
 * and a multi-speaker one, both held by one TextToAudioManagerViewModel taken from the page's
 * DataContext. Handlers turn clicks, key presses, focus and scroll events into flag changes and
 * command calls on the single or multi sub-view-model, picked by vm.TabIndex, where 0 means
 * single. Events and PropertyChanged from the multi view model flow back into the page to refresh
 * the character-count label and scroll the character list. In the multi tab, every text box has
 * its MaxLength reset on focus and on each edit to keep a 12000-character total and a
 * 1000-character cap per box. Scrolling near the bottom of the history list asks the view model
 * for another page of history.
 */
using Zenvitor.LightEditorPro.Controls;
using Zenvitor.LightEditorPro.Extensions;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels.Operate;
using Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel;
using RecCloud.CustomControl.Controls;
using ImageButton = Zenvitor.LightEditorPro.Controls.ImageButton;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Effects;
using System.Windows.Shapes;
using Xceed.Wpf.Toolkit;
using RecCloud.WebServer.Model.AITextToVoice;
using static Zenvitor.LightEditorPro.ViewModels.Operate.TextToAudioViewModel.MultiTextToAudioViewModel;
using Xceed.Wpf.Toolkit.Core.Utilities;
using Zenvitor.LightEditorPro.Converters;

namespace Zenvitor.LightEditorPro.Pages
{
    public partial class AITextToVoicePage : Page
    {
        /// <summary>
        /// Set once in the constructor; every handler dereferences it, so the DataContext must
        /// already be a TextToAudioManagerViewModel once InitializeComponent returns.
        /// </summary>
        private TextToAudioManagerViewModel vm;
        /// <summary>
        /// Filled lazily by both text-list ScrollChanged handlers; whichever list scrolls first
        /// fills it, and the other handler then skips its own search.
        /// </summary>
        private ScrollViewer txtListScrollViewer;
        /// <summary>
        /// Found from multiHistoryListView's visual tree on the first scroll event, then reused for
        /// the paging check.
        /// </summary>
        private ScrollViewer historyListScrollViewer; //listView滚动容器

        public AITextToVoicePage()
        {
            InitializeComponent();
            // 获取数据模型
            vm = DataContext as TextToAudioManagerViewModel;
            // These three subscriptions are the only path by which view-model changes reach the
            // count label and the character scroller.
            vm.MultiTextToAudioViewModel.PropertyChanged += MultiTextToAudioViewModel_PropertyChanged;
            //注册角色添加回调
            vm.MultiTextToAudioViewModel.OnCharacterAdded += MultiTextToAudioViewModel_OnCharacterAdded;
            //注册文字改变回调
            vm.MultiTextToAudioViewModel.OnTextContentsChanged += MultiTextToAudioViewModel_OnTextContentsChanged;
        }

        private void MultiTextToAudioViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only a CurrentItem change is handled, so the count label follows the newly selected
            // item; a null item leaves the previous count showing.
            if (e.PropertyName.Equals("CurrentItem"))
            {
                if (vm.MultiTextToAudioViewModel.CurrentItem != null)
                {
                    // Sums the lengths of all content entries, e.g. "Hi" and "Hello" give 7.
                    var total = vm.MultiTextToAudioViewModel.CurrentItem.Contents.Sum(s => s.Content.Length);
                    txtTotalText.Text = total.ToString();
                }
            }
        }

        private void MultiTextToAudioViewModel_OnCharacterAdded()
        {
            //角色匹配多个时滑动到底部
            characterScrollViewer.ScrollToEnd();
        }

        private void helpWrite_Click(object sender, RoutedEventArgs e)
        {
            // The "single" mode tag separates this event from the multi-tab counterpart, which
            // sends the same button name.
            var htmlInputDict = new Dictionary<string, string>
            {
                { "mode", "single" },
                { "event_name", "button_click" },
                { "button_name", "click_AI_write" },
                {"page_name","text-to-speech" }
            };
            BehaviorStatistics.RealTimeSetDataNew(htmlInputDict);
            // A true result from WarningTip blocks the popup; only a false result opens it.
            bool isWarning= vm.SingleTextToAudioViewModel.WarningTip();
            if (!isWarning)
            {
                vm.SingleTextToAudioViewModel.IsHelpMeWritePopup = true;
            }
        }

        /// <summary>
        /// Same logging pattern as the AI-write button, but the translation popup opens with no
        /// warning check.
        /// </summary>
        private void translationBtn_Click(object sender, RoutedEventArgs e)
        {
            var htmlInputDict = new Dictionary<string, string>
            {
                { "mode", "single" },
                { "event_name", "button_click" },
                { "button_name", "click_trans" },
                {"page_name","text-to-speech" }
            };
            BehaviorStatistics.RealTimeSetDataNew(htmlInputDict);
            vm.SingleTextToAudioViewModel.IsTranslationPopup = true;
        }

        /// <summary>
        /// The visual tree is searched only while nothing has been cached, so later scroll events
        /// cost nothing.
        /// </summary>
        private void txtAiTextToVoice_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (txtListScrollViewer == null)
            {
                var scrollView = FindScrollViewer(txtAiTextToVoice);
                if (scrollView != null)
                {
                    txtListScrollViewer = scrollView;
                }
            }
        }

        /// <summary>
        /// Depth-first search that returns d itself when it is a ScrollViewer, otherwise the first
        /// one found among its children in child-index order, or null when the subtree holds none.
        /// </summary>
        private ScrollViewer FindScrollViewer(DependencyObject d)
        {
            if (d is ScrollViewer)
            {
                return d as ScrollViewer;
            }

            var count = VisualTreeHelper.GetChildrenCount(d);
            for (int i = 0; i < count; i++)
            {
                DependencyObject v = VisualTreeHelper.GetChild(d, i);
                ScrollViewer o = FindScrollViewer(v);
                if (o != null)
                {
                    return o;
                }
            }
            return null;
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            // Runs on each Loaded event, so HasSource becomes true again whenever the page is
            // shown.
            vm.HasSource = true;
        }

        /// <summary>
        /// 列表按钮点击
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Handle_ListViewItemButtonDown(object sender, RoutedEventArgs e)
        {
            // The sender is the item's button, and its DataContext is the list entry it belongs
            // to.
            object dataContext = (sender as Button).DataContext;

            var tabIndex = vm.TabIndex;
            // Only the active tab's popup is told to stay open, e.g. TabIndex 1 gives single false
            // and multi true.
            vm.SingleTextToAudioViewModel.IsPopuStaysOpen = tabIndex == 0;
            vm.MultiTextToAudioViewModel.IsPopuStaysOpen = tabIndex != 0;
            // Only BackgroundMusic entries change the selection; other items just update the popup
            // flags above.
            if (dataContext is BackgroundMusic backgroundMusic)
            {
                TextToAudioViewModelBase textModel = tabIndex == 0 ? vm.SingleTextToAudioViewModel : vm.MultiTextToAudioViewModel;
                textModel.SelectedBackgroundMusicItem = backgroundMusic;
            }
        }

        private void Handle_MediaElementPause(object sender, MouseButtonEventArgs e)
        {
            var sl = sender as FrameworkElement;
            var dataContext = sl?.DataContext;
            var selectedBackgroundMusicItem = vm.TabIndex == 0 ? vm.SingleTextToAudioViewModel.SelectedBackgroundMusicItem : vm.MultiTextToAudioViewModel.SelectedBackgroundMusicItem;
            // Reference comparison: clicking an entry other than the tab's selected music first
            // stops whatever played last.
            if (dataContext != selectedBackgroundMusicItem)
            {
                //点击播放当前音频时。如果不是正在播放的音频，先停止正在播放的音频
                MediaPlayerElement.PauseLast();
            }

            // Both tabs' popups are then allowed to close, whichever tab is active.
            vm.SingleTextToAudioViewModel.IsPopuStaysOpen = false;
            vm.MultiTextToAudioViewModel.IsPopuStaysOpen = false;
        }

        private void backgroundMusic_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Opens the single tab's music list; the multi tab has its own popup handler.
            popupMusicList.IsOpen = true;
        }

        private void elementLoaded(object sender, RoutedEventArgs e)
        {
            // The volume binding is made in code at load time, with Source fixed to the element's
            // current DataContext, so the item's ItemVolume and the player volume update each
            // other.
            var mp = sender as MediaPlayerElement;
            BindingOperations.SetBinding(mp, MediaPlayerElement.VolumeProperty,
                new Binding("ItemVolume") { Source = mp.DataContext, Mode = BindingMode.TwoWay });
        }

        private void UploadTemplatePreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Same item check as the pause handler, but this path keeps the active tab's popup
            // open instead of closing both.
            var sl = sender as FrameworkElement;
            var dataContext = sl?.DataContext;
            var selectedBackgroundMusicItem = vm.TabIndex == 0 ? vm.SingleTextToAudioViewModel.SelectedBackgroundMusicItem : vm.MultiTextToAudioViewModel.SelectedBackgroundMusicItem;

            var tabIndex = vm.TabIndex == 0;
            vm.SingleTextToAudioViewModel.IsPopuStaysOpen = tabIndex;
            vm.MultiTextToAudioViewModel.IsPopuStaysOpen = !tabIndex;

            // Picks the music list that belongs to the active tab.
            var listView = vm.TabIndex == 0 ? musicListView : this.multiMusicListView;
            if (dataContext != selectedBackgroundMusicItem)
            {
                //点击播放当前音频时。如果不是正在播放的音频，先停止正在播放的音频
                MediaPlayerElement.PauseLast();
                // A click on a different entry resets that tab's list selection to its first item.
                listView.SelectedIndex = 0;
            }
        }

        private void MultitxtAiTextToVoice_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            // Shares txtListScrollViewer with the single-tab handler, so this search is skipped if
            // the single list already filled it.
            if (txtListScrollViewer == null)
            {
                var scrollView = FindScrollViewer(MultitxtAiTextToVoice);
                if (scrollView != null)
                {
                    txtListScrollViewer = scrollView;
                }
            }
        }

        private void MultihelpWrite_Click(object sender, RoutedEventArgs e)
        {
            // Multi-tab twin of helpWrite_Click, tagged with mode "multi" and checked against the
            // multi view model's warning.
            var htmlInputDict = new Dictionary<string, string>
            {
                { "mode", "multi" },
                { "event_name", "button_click" },
                { "button_name", "click_AI_write" },
                {"page_name","text-to-speech" }
            };
            BehaviorStatistics.RealTimeSetDataNew(htmlInputDict);
            bool isWarning = vm.MultiTextToAudioViewModel.WarningTip();
            if (!isWarning)
            {
                vm.MultiTextToAudioViewModel.IsHelpMeWritePopup = true;
            }
        }

        private void MultitranslationBtn_Click(object sender, RoutedEventArgs e)
        {
            // Multi-tab twin of the translation button, logged with mode "multi".
            var htmlInputDict = new Dictionary<string, string>
            {
                { "mode", "multi" },
                { "event_name", "button_click" },
                { "button_name", "click_trans" },
                {"page_name","text-to-speech" }
            };
            BehaviorStatistics.RealTimeSetDataNew(htmlInputDict);
            vm.MultiTextToAudioViewModel.IsTranslationPopup = true;
        }

        private void MultitxtAiTextToVoice_Loaded(object sender, RoutedEventArgs e)
        {
            // The warning panel's visibility follows InvalidCount on MultitxtAiTextToVoice through
            // application-level converters; FindResource throws when a key is missing, so both
            // resources must exist before this runs.
            multiTextBoxWrapPanel.SetBinding(
                    VisibilityProperty,
                    new Binding()
                    {
                        ElementName = "MultitxtAiTextToVoice",
                        Path = new PropertyPath("InvalidCount"),
                        Converter = Application.Current.FindResource("CountToVisibilityConverter") as CountToVisibilityConverter
                    });

            // The same InvalidCount drives the warning text, with "IllegalTip1" passed as the
            // converter parameter.
            multiTextBoxTxtBlock.SetBinding(TextBlock.TextProperty, new Binding()
            {
                ElementName = "MultitxtAiTextToVoice",
                Path = new PropertyPath("InvalidCount"),
                Converter = Application.Current.FindResource("StringFormatExConverter") as StringFormatExConverter,
                ConverterParameter = "IllegalTip1"
            });

            // A binding with ElementName and no Path yields the element itself, so the button's
            // command receives the text control.
            multiTextBoxButton.SetBinding(ImageButton.CommandParameterProperty, new Binding()
            {
                ElementName = "MultitxtAiTextToVoice"
            });


            // Points the single and multi storyboards at their image buttons; this repeats on each
            // Loaded event.
            Storyboard.SetTarget(singleStory1, singleImagebutton);
            Storyboard.SetTarget(singleStory2, singleImagebutton);
            Storyboard.SetTarget(multiStory3, multiimagebutton);
            Storyboard.SetTarget(multiStory6, multiimagebutton);
        }

        private void multiBackgroundMusic_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            multiPopupMusicList.IsOpen = true;
        }

        private void Border_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            //在ImageToggleButton上点击不会弹出popup
            if (e.Source is ImageToggleButton)
            {
                return;
            }

            // Anchors the character popup to the clicked border, then runs the show command with
            // that border's data item.
            popupCharacter.PlacementTarget = sender as Border;
            vm.MultiTextToAudioViewModel.ShowCharacterPopupCommand.Execute((sender as Border).DataContext);
        }

        private void ListView_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only the first newly selected item is brought into view; a pure deselection does
            // nothing.
            if (e.AddedItems.Count > 0)
            {
                (sender as ListView).ScrollIntoView(e.AddedItems[0]);
            }
        }

        private void popupCharacter_Opened(object sender, EventArgs e)
        {
            //三方控件会被清除选中状态
            listViewMultiSound.SetBinding(Selector.SelectedIndexProperty, new Binding()
            {
                Path = new PropertyPath("MultiTextToAudioViewModel.SelectedVoiceIndex"),
                Mode = BindingMode.TwoWay
            });

            listTypes.SetBinding(Selector.SelectedIndexProperty, new Binding()
            {
                Path = new PropertyPath("MultiTextToAudioViewModel.SelectedSoundTypeIndex"),
                Mode = BindingMode.TwoWay
            });
        }

        private void MultiSlider_DragCompleted(object sender, RoutedEventArgs e)
        {
            // History is saved after a slider drag only while the multiplayer tone page is
            // visible; a null command skips the save.
            if (vm.MultiTextToAudioViewModel.MultiplayerTonePage == Visibility.Visible)
            {
                vm.MultiTextToAudioViewModel.SaveHistoryCommand?.Execute(null);
            }
        }

        private void Grid_MouseEnter(object sender, MouseEventArgs e)
        {
            // The lookup result is used without a null check, so each hovered grid must contain an
            // ImageButton named "btnDelete".
            var ib = VisualTreeHelperEx.FindDescendantByName(sender as Grid, "btnDelete") as ImageButton;
            if (ib.DataContext is CharacterItem dc)
            {
                // A character mapped by any content entry shows the "No" cursor on its delete
                // button, and an unused one shows a hand.
                bool isNotUsed = !vm.MultiTextToAudioViewModel.CurrentItem.Contents.Any(s => dc.Equals(s.MapCharacter));
                ib.Cursor = isNotUsed ? Cursors.Hand : Cursors.No;
            }
        }

        private void MultiTextToAudioViewModel_OnTextContentsChanged()
        {
            // Unlike the PropertyChanged handler, this one does not check CurrentItem for null.
            var total = vm.MultiTextToAudioViewModel.CurrentItem.Contents.Sum(s => s.Content.Length);
            txtTotalText.Text = total.ToString();
        }

        private void txtContent_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Marks the focused box's ContentItem as the current item's selected entry before the
            // limits are recomputed.
            if (sender is FrameworkElement f && f.DataContext is ContentItem item)
            {
                vm.MultiTextToAudioViewModel.CurrentItem.SelectedContentItem = item;
            }

            var textBox = sender as TextBox;

            var total = vm.MultiTextToAudioViewModel.CurrentItem.Contents.Sum(s => s.Content.Length);
            // The total includes this box's own text, so adding its length back gives the room
            // left for this box alone.
            var free = 12000 - total;
            var newCount = free + textBox.Text.Length;

            // Example: total 11500 with this box holding 300 gives free 500 and a limit of 800;
            // total 2000 with 300 gives 10300, capped to 1000.
            if (newCount > 1000)
            {
                newCount = 1000;
            }

            textBox.MaxLength = Math.Min(1000, newCount);
            txtTotalText.Text = total.ToString();

            // Refreshes the merge status once the selected entry has changed.
            vm.MultiTextToAudioViewModel.CurrentItem.UpdateContentsMergeStatus();
        }

        private void txtContent_TextChanged(object sender, TextChangedEventArgs e)
        {
            // Repeats the focus-time limit on every edit; MaxLength only stops further typing and
            // does not cut text that is already there.
            var textBox = sender as TextBox;

            var total = vm.MultiTextToAudioViewModel.CurrentItem.Contents.Sum(s => s.Content.Length);
            var free = 12000 - total;
            var newCount = free + textBox.Text.Length;

            if (newCount > 1000)
            {
                newCount = 1000;
            }

            textBox.MaxLength = Math.Min(1000, newCount);
            txtTotalText.Text = total.ToString();

            // The view model is notified of the edit before the merge status is recomputed.
            vm.MultiTextToAudioViewModel.OnContentChanged();
            vm.MultiTextToAudioViewModel.CurrentItem.UpdateContentsMergeStatus();
        }

        private void multiHistoryListView_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            if (historyListScrollViewer == null)
            {
                var scrollView = FindScrollViewer(multiHistoryListView);
                if (scrollView != null)
                {
                    historyListScrollViewer = scrollView;
                }
            }


            // 检查是否距离底部 50像素 距离列表底部50像素内请求下一页数据
            if (historyListScrollViewer != null && historyListScrollViewer.VerticalOffset > 0)
            {
                // Example: ScrollableHeight 800 and offset 760 give 760 >= 750, so the next page
                // is requested; every scroll event inside this zone makes another call.
                if (historyListScrollViewer.VerticalOffset >= historyListScrollViewer.ScrollableHeight - 50)
                {
                    // 此处执行加载更多数据的操作
                    if (vm != null)
                    {
                        vm.MultiTextToAudioViewModel.LoadHistoryData(true, vm.MultiTextToAudioViewModel.RecordFilterText);
                    }
                }
            }

            // A flag set on the view model is consumed here once: the list jumps back to the top
            // and the flag is cleared.
            if (vm.MultiTextToAudioViewModel.shouldResetScrollPosition)
            {
                historyListScrollViewer.ScrollToVerticalOffset(0); // 回到顶部
                vm.MultiTextToAudioViewModel.shouldResetScrollPosition = false;
            }
        }
        private void music_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Marking the event handled stops the click from bubbling to parent elements.
            e.Handled = true;
        }

        //搜索声音
        private void TipTextBox_KeyDown(object sender, KeyEventArgs e)
        {
            // Return starts a voice search with the current search text; other keys pass through
            // unchanged.
            if (e.Key == Key.Return)
            {
                vm.MultiTextToAudioViewModel.SearchCommand.Execute(null);
            }
        }

        //文件名更多字符隐藏enter
        private void txtInputName_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                //enter 富文本会换行
                Keyboard.ClearFocus();
            }
        }
        private void border_PreviewMouseDown(object sender, MouseButtonEventArgs e)
        {
            // The name box is looked up inside the border that received the tunnelling mouse-down.
            var textBox = VisualTreeHelperEx.FindDescendantByName(sender as Border, "txtInputName") as TextBox;
            if (textBox != null)
            {
                // Clicking anywhere in the border other than the focused name box ends editing and
                // swallows that click, so it does nothing else.
                if (e.Source != textBox && textBox.IsKeyboardFocused)
                {
                    Keyboard.ClearFocus();
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// 清空搜索关键字并打开声音选择 按钮
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void multiimg_Click(object sender, RoutedEventArgs e)
        {
            // The search keyword is cleared before the voice picker opens, so it starts
            // unfiltered.
            vm.MultiTextToAudioViewModel.SearchText = string.Empty;

            vm.MultiTextToAudioViewModel.IsSpecifiedPopup = true;
        }

        private void singleTextLangGrid_Click(object sender, RoutedEventArgs e)
        {
            // Single-tab twin of multiimg_Click: resets the search text, then opens the picker.
            vm.SingleTextToAudioViewModel.SearchText = "";

            vm.SingleTextToAudioViewModel.IsSpecifiedPopup = true;
        }
    }
}
