using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Zenvitor.Utils.VideoGrabber.Resources.Images;

namespace Zenvitor.Utils.VideoGrabber.UserControlDetection
{
    /// <summary>
    /// The detector's tab strip: a row of tabs with an add button, and under it the bar of the
    /// active tab (back, forward, reload or stop, address, add to download). It holds no browsers:
    /// it asks for them through its events, each tab known by its key.
    /// </summary>
    internal class UserControlChromeHeader : UserControl
    {
        private readonly List<TabInfo> _tabs = new List<TabInfo>();
        private readonly FlowLayoutPanel _tabStrip;
        private readonly ImageButton _btnAddTab;
        private readonly ImageButton _btnGoBack;
        private readonly ImageButton _btnGoForward;
        private readonly ImageButton _btnReload;
        private readonly ImageButton _btnStop;
        private readonly TextBox _txtAddress;
        private readonly ImageButton _btnAddToDownload;
        private TabInfo _active;

        public event EventHandler<DataEventArgs<Tuple<string, string, string>>> AddPage;

        public event EventHandler<DataEventArgs<string>> RemovePage;

        public event EventHandler ClearPage;

        public event EventHandler<DataEventArgs<string>> ActivePage;

        /// <summary>(key, url, action): a url to open, or action 1 back, 2 forward, 3 reload, 4 stop.</summary>
        public event EventHandler<DataEventArgs<Tuple<string, string, int>>> PageControl;

        public event EventHandler<DataEventArgs<string>> AddPageToDownload;

        public UserControlChromeHeader()
        {
            // Sized by the two rows of the header, not in pixels: the designer's scaling of the
            // header then holds for all of it.
            _tabStrip = new FlowLayoutPanel { Dock = DockStyle.Fill, WrapContents = false, Margin = new Padding(0), Padding = new Padding(0) };
            _tabStrip.Resize += (sender, args) => _tabs.ForEach(tab => tab.Header.Height = _tabStrip.ClientSize.Height);
            _btnAddTab = NewButton(Images.BrowserButtonAddTabNormal, Images.BrowserButtonAddTabHover, Images.BrowserButtonAddTabDown);
            _btnAddTab.Click += (sender, args) => OpenTab(null, null);
            _tabStrip.Controls.Add(_btnAddTab);

            _btnGoBack = NewButton(Images.BrowserButtonGoBackNormal, Images.BrowserButtonGoBackHover, Images.BrowserButtonGoBackDown);
            _btnGoBack.Click += (sender, args) => RaisePageControl(null, 1);
            _btnGoForward = NewButton(Images.BrowserButtonGoForwardNormal, Images.BrowserButtonGoForwardHover, Images.BrowserButtonGoForwardDown);
            _btnGoForward.Click += (sender, args) => RaisePageControl(null, 2);
            _btnReload = NewButton(Images.BrowserButtonReloadNormal, Images.BrowserButtonReloadHover, Images.BrowserButtonReloadDown);
            _btnReload.Click += (sender, args) => RaisePageControl(null, 3);
            _btnStop = NewButton(Images.BrowserButtonStopNormal, Images.BrowserButtonStopHover, Images.BrowserButtonStopDown);
            _btnStop.Click += (sender, args) => RaisePageControl(null, 4);
            _btnStop.Visible = false;
            _txtAddress = new TextBox { Anchor = AnchorStyles.Left | AnchorStyles.Right, BorderStyle = BorderStyle.FixedSingle };
            _txtAddress.KeyDown += TxtAddressOnKeyDown;
            _btnAddToDownload = NewButton(Images.BrowserButtonAddToDownloadNormal, Images.BrowserButtonAddToDownloadHover, Images.BrowserButtonAddToDownloadDown);
            _btnAddToDownload.Click += (sender, args) =>
            {
                if (!string.IsNullOrWhiteSpace(_active?.Url))
                {
                    AddPageToDownload.Raise(this, DataEventArgs.Create(_active.Url));
                }
            };

            var bar = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 6, RowCount = 1, Margin = new Padding(0) };
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            bar.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            bar.Controls.Add(_btnGoBack, 0, 0);
            bar.Controls.Add(_btnGoForward, 1, 0);
            bar.Controls.Add(_btnReload, 2, 0);
            bar.Controls.Add(_btnStop, 3, 0);
            bar.Controls.Add(_txtAddress, 4, 0);
            bar.Controls.Add(_btnAddToDownload, 5, 0);

            var rows = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 1, RowCount = 2, Margin = new Padding(0) };
            rows.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            rows.RowStyles.Add(new RowStyle(SizeType.Percent, 50F));
            rows.Controls.Add(_tabStrip, 0, 0);
            rows.Controls.Add(bar, 0, 1);
            Controls.Add(rows);
            UpdateBar();
        }

        public TabInfo this[string key] => _tabs.FirstOrDefault(tab => tab.Key == key);

        /// <summary>Opens a tab on url, or on html shown as url; an empty url is the start page.</summary>
        public void OpenTab(string url, string html)
        {
            var tab = new TabInfo(this, "tab" + Guid.NewGuid().ToString("N"), url);
            _tabs.Add(tab);
            _tabStrip.Controls.Add(tab.Header);
            _tabStrip.Controls.SetChildIndex(_btnAddTab, _tabStrip.Controls.Count - 1);
            AddPage.Raise(this, DataEventArgs.Create(Tuple.Create(tab.Key, url, html)));
            Activate(tab);
        }

        public void CloseTab(string key)
        {
            var tab = this[key];
            if (tab == null)
            {
                return;
            }
            var index = _tabs.IndexOf(tab);
            _tabs.Remove(tab);
            _tabStrip.Controls.Remove(tab.Header);
            tab.Header.Dispose();
            if (_active == tab)
            {
                _active = null;
            }
            RemovePage.Raise(this, DataEventArgs.Create(key));
            if (_active == null && _tabs.Count > 0)
            {
                Activate(_tabs[Math.Min(index, _tabs.Count - 1)]);
            }
            UpdateBar();
        }

        private void Activate(TabInfo tab)
        {
            _active = tab;
            _tabs.ForEach(UpdateTab);
            ActivePage.Raise(this, DataEventArgs.Create(tab.Key));
        }

        private void RaisePageControl(string url, int action)
        {
            if (_active != null)
            {
                PageControl.Raise(this, DataEventArgs.Create(Tuple.Create(_active.Key, url, action)));
            }
        }

        private void TxtAddressOnKeyDown(object sender, KeyEventArgs e)
        {
            var text = _txtAddress.Text.Trim();
            if (e.KeyCode != Keys.Enter || text.Length == 0)
            {
                return;
            }
            e.SuppressKeyPress = true;
            RaisePageControl(text.Contains("://") ? text : "http://" + text, 0);
        }

        private ImageButton NewButton(Image normal, Image hover, Image down)
        {
            return new ImageButton
            {
                NormalImage = normal,
                HoverImage = hover,
                DownImage = down,
                FlatStyle = FlatStyle.Flat,
                AutoSize = true,
                Dock = DockStyle.Fill,
                Margin = new Padding(0),
                TabStop = false,
            };
        }

        private void UpdateTab(TabInfo tab)
        {
            tab.Title.Text = string.IsNullOrWhiteSpace(tab.Text) ? tab.Url : tab.Text;
            tab.Icon.Image = tab.Favicon?.ToBitmap() ?? Images.BrowserFavicon;
            tab.Header.BackColor = tab == _active ? Color.White : BackColor;
            if (tab == _active)
            {
                UpdateBar();
            }
        }

        private void UpdateBar()
        {
            _btnGoBack.Enabled = _active?.CanGoBack == true;
            _btnGoForward.Enabled = _active?.CanGoForward == true;
            _btnReload.Enabled = _active?.CanReload == true;
            _btnReload.Visible = _active?.IsLoading != true;
            _btnStop.Visible = _active?.IsLoading == true;
            _btnAddToDownload.Enabled = !string.IsNullOrWhiteSpace(_active?.Url);
            if (!_txtAddress.Focused)
            {
                _txtAddress.Text = _active?.Url ?? string.Empty;
            }
        }

        /// <summary>One tab: what its page shows, set by the page's browser.</summary>
        public class TabInfo
        {
            private readonly UserControlChromeHeader _owner;
            private string _url;
            private string _text;
            private bool _canGoBack;
            private bool _canGoForward;
            private bool _canReload;
            private bool _isLoading;
            private Icon _favicon;

            internal TabInfo(UserControlChromeHeader owner, string key, string url)
            {
                _owner = owner;
                Key = key;
                _url = url;
                Icon = new PictureBox { Size = new Size(DpiEx.GetScaledValue(16), DpiEx.GetScaledValue(16)), SizeMode = PictureBoxSizeMode.Zoom, Anchor = AnchorStyles.None };
                Title = new Label { AutoEllipsis = true, Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleLeft };
                var close = owner.NewButton(Images.BrowserButtonCloseTabNormal, Images.BrowserButtonCloseTabHover, Images.BrowserButtonCloseTabDown);
                close.Click += (sender, args) => owner.CloseTab(Key);
                Header = new TableLayoutPanel { ColumnCount = 3, RowCount = 1, Width = DpiEx.GetScaledValue(220), Height = owner._tabStrip.ClientSize.Height, Margin = new Padding(0) };
                Header.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
                Header.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
                Header.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
                Header.Controls.Add(Icon, 0, 0);
                Header.Controls.Add(Title, 1, 0);
                Header.Controls.Add(close, 2, 0);
                Header.Click += (sender, args) => owner.Activate(this);
                Title.Click += (sender, args) => owner.Activate(this);
            }

            public string Key { get; }

            public string Url { get => _url; set => Set(ref _url, value); }

            public string Text { get => _text; set => Set(ref _text, value); }

            public bool CanGoBack { get => _canGoBack; set => Set(ref _canGoBack, value); }

            public bool CanGoForward { get => _canGoForward; set => Set(ref _canGoForward, value); }

            public bool CanReload { get => _canReload; set => Set(ref _canReload, value); }

            public bool IsLoading { get => _isLoading; set => Set(ref _isLoading, value); }

            public Icon Favicon { get => _favicon; set => Set(ref _favicon, value); }

            internal TableLayoutPanel Header { get; }

            internal Label Title { get; }

            internal PictureBox Icon { get; }

            private void Set<T>(ref T field, T value)
            {
                field = value;
                if (_owner._tabs.Contains(this))
                {
                    _owner.UpdateTab(this);
                }
            }
        }
    }
}
