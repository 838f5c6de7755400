/*
 * A WPF window hosts the text box txtInput for typing a piece of text, and a caller places and
 * sizes it and sets its color and font through properties that write straight to txtInput.
 * SetOwner attaches the window to a native window handle. SaveToImage draws gridRoot into a PNG
 * with the caret hidden. Once the window has loaded, size changes are reported through
 * WindowSizeChanged, and pressing Escape raises EscapePressed.
 */
namespace Zenvitor.Utils.ScreenshotLight.WPF
{
    using System;
    using System.Windows;
    using System.Windows.Forms.Integration;
    using System.Windows.Input;
    using System.Windows.Interop;
    using System.Windows.Media;
    using System.Windows.Media.Imaging;

    public partial class TextInputWindow : Window
    {
        /// <summary>
        /// 背景为透明
        /// </summary>
        static readonly SolidColorBrush nullBrush = new SolidColorBrush(
            System.Windows.Media.Color.FromArgb(0x0, 0x0, 0x0, 0x0));

        /// <summary>
        /// Starts as red. The setter returns early on an equal color, so a new brush is only built
        /// when the color really changes.
        /// </summary>
        Color inputTextColor = System.Windows.Media.Colors.Red;
        public Color TextColor
        {
            get => inputTextColor;
            set
            {
                if (inputTextColor == value)
                    return;
                inputTextColor = value;
                txtInput.Foreground = new SolidColorBrush(inputTextColor);
            }
        }

        public double TextFontSize
        {
            // Returns txtInput.FontSize cut down to a whole number. That is the value after
            // DpiProcessor.GetScaledValue with ScaleXY.X, so reading it back may not give the
            // number that was set.
            get => (int)txtInput.FontSize;
            set => txtInput.FontSize = DpiProcessor.GetScaledValue((float)value, ScaleXY.X);
        }

        string textFontFamily;
        public string TextFontFamily
        {
            get => textFontFamily;
            set
            {
                if (textFontFamily == value)
                    return;
                textFontFamily = value;
                txtInput.FontFamily = new FontFamily(textFontFamily);
            }
        }

        public bool TextFontUnderline
        {
            // Reads true only when the decorations equal the Underline collection. Setting false
            // assigns null, which removes any decoration.
            get => txtInput.TextDecorations == TextDecorations.Underline;
            set => txtInput.TextDecorations = (value ? TextDecorations.Underline : null);
        }

        public bool TextFontItalic
        {
            get => txtInput.FontStyle == FontStyles.Italic;
            set => txtInput.FontStyle = (value ? FontStyles.Italic : FontStyles.Normal);
        }

        public bool TextFontBold
        {
            get => txtInput.FontWeight == FontWeights.Bold;
            set => txtInput.FontWeight = value ? FontWeights.Bold : FontWeights.Regular;
        }

        public Rect GetBounds() => new Rect(Left, Top, Width, Height);

        public void SetBounds(double left, double top, double width, double height)
        {
            Left = left; Top = top; Width = width; Height = height;
        }

        public void SetMaxSize(double maxWidth, double maxHeight)
        {
            MaxWidth = maxWidth; MaxHeight = maxHeight;
        }

        public void SetMinSize(double minWidth, double minHeight)
        {
            MinWidth = minWidth; MinHeight = minHeight;
        }

        /// <param name="hwnd">Window handle in form of an IntPtr</param>
        /// <param name="topmost">Whether the window stays on top or not</param>
        public void SetOwner(IntPtr? hwnd, bool? topmost)
        {
            // A null topmost counts as false.
            Topmost = topmost.HasValue && topmost.Value;
            // The helper sets the native owner of this window. A null hwnd gives IntPtr.Zero,
            // which means no owner.
            var interop = new WindowInteropHelper(this)
            {
                Owner = hwnd.HasValue ? hwnd.Value : IntPtr.Zero,
            };
        }

        public string Text
        {
            get => txtInput.Text;
            set => txtInput.Text = value;
        }

        public System.IO.MemoryStream SaveToImage()
        {
            // The caret brush is saved so the caret can be made invisible in the picture. The
            // finally block puts it back even if rendering or encoding throws.
            var caretBrush = txtInput.CaretBrush;
            try
            {
                txtInput.CaretBrush = nullBrush;
                // Forces a layout pass so the transparent caret and the current size are in effect
                // before rendering.
                UpdateLayout();
                // The pixel size is Width and Height truncated, at 96 DPI. The caller owns the
                // returned stream, and after Save its position is at the end.
                var bitmap = new RenderTargetBitmap((int)Width, (int)Height, 96d, 96d, System.Windows.Media.PixelFormats.Pbgra32);
                bitmap.Render(gridRoot);
                var stream = new System.IO.MemoryStream();
                BitmapEncoder encoder = new PngBitmapEncoder();
                encoder.Frames.Add(BitmapFrame.Create(bitmap));
                encoder.Save(stream);
                return stream;
            }
            finally
            {
                txtInput.CaretBrush = caretBrush;
            }
        }

        /// <summary>
        /// The empty default handlers let Invoke be called without a null check.
        /// </summary>
        public event Action EscapePressed = () => { };

        public event Action<double, double> WindowSizeChanged = (a, b) => { };

        public TextInputWindow()
        {
            InitializeComponent();
            // Lets the text box get keyboard input when this window is shown modelessly from a
            // Windows Forms message loop.
            ElementHost.EnableModelessKeyboardInterop(this);
            Loaded += OnLoaded;
        }

        void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Subscribing only after Loaded means that size changes made before the window has
            // loaded are not reported.
            SizeChanged += OnSizeChanged;
        }

        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            // Puts the caret in the text box once the content has first been drawn.
            txtInput.Focus();
        }

        private void OnSizeChanged(object sender, SizeChangedEventArgs e) 
            => WindowSizeChanged.Invoke(e.NewSize.Width, e.NewSize.Height);

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            // Escape only raises the event. The window does not close itself here.
            if (e.Key == Key.Escape)
            {
                EscapePressed.Invoke();
            }
        }
    }
}
