/*
 * An overlay window, sized around a target window, that places four image and text pairs next to
 * target rectangles inside it: title/tail, remove watermark, add watermark and add jump. The
 * caller must set every Target property before the window loads, because OnLoaded reads them once
 * to size the window and position the markers. Left positions are measured from the grid's left
 * margin and bottom positions from the window height. The overlay closes on any mouse-button
 * release.
 */
using Zenvitor.ScreenRecorderPro3.Windows;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// VideoEditMaskWindow.xaml 的交互逻辑
    /// </summary>
    public partial class VideoEditMaskWindow : Window
    {
        /// <summary>
        /// The offset math uses TargetWindow.Height with the other Target rectangles' Top values,
        /// so those rectangles are treated as offsets inside TargetWindow.
        /// </summary>
        public Rect TargetWindow
        {
            get;
            set;
        }
        public Rect TargetJump
        {
            get;
            set;
        }
        public Rect TargetWatermark
        {
            get;
            set;
        }
        public Rect TargetTitleTail
        {
            get;
            set;
        }
        public Rect TargetRemoveWatermark
        {
            get;
            set;
        }
        public VideoEditMaskWindow()
        {
            InitializeComponent();

            this.FontFamily = MediaFonts.FontFamilyDefault;

            this.Loaded += OnLoaded;
        }

        /// <summary>
        /// Preview fires before child elements can handle the release, so a release anywhere closes
        /// the overlay.
        /// </summary>
        protected override void OnPreviewMouseUp(MouseButtonEventArgs e)
        {
            base.OnPreviewMouseUp(e);
            this.Close();
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // The overlay starts 30 left of and 20 above the target, and is 61 wider and 40
            // taller, so it reaches 31 past the right edge and 20 below the bottom.
            WindowExt.SetBounds(this, new Rect(this.TargetWindow.Left - 30, this.TargetWindow.Top - 20, this.TargetWindow.Width + 61, this.TargetWindow.Height + 40));
            var margin = this.gridRoot.Margin;

            // Added to every marker's bottom offset below.
            double baseHorizontalToA = 19;
            //标题/片尾
            double targetShowConstL = -16;
            double targetShowConstB = 35;
            // Left = target Left - margin Left - constL; for Left 200 and margin 10 this gives 200
            // - 10 + 16 = 206.
            double targetShowHorizontalMenuA = TargetTitleTail.Left - margin.Left - targetShowConstL;
            // Bottom = distance from the target's top to the window bottom, less margin and
            // constB, plus 19; Height 600, Top 500 and margin 10 give 600 - 500 - 10 - 35 + 19 =
            // 74.
            double targetShowVerticalMenuA = this.TargetWindow.Height - TargetTitleTail.Top - margin.Bottom - targetShowConstB + baseHorizontalToA;
            Canvas.SetLeft(this.imgTitleTail, targetShowHorizontalMenuA);
            Canvas.SetBottom(this.imgTitleTail, targetShowVerticalMenuA);
            // ActualWidth/ActualHeight come from the layout pass already done at Loaded. The text
            // sits right of the image, with its top 8 below the image's top.
            Canvas.SetLeft(this.tbTitleTail, targetShowHorizontalMenuA + this.imgTitleTail.ActualWidth);
            Canvas.SetBottom(this.tbTitleTail, targetShowVerticalMenuA + this.imgTitleTail.ActualHeight - this.tbTitleTail.ActualHeight - 8);

            //去除水印
            targetShowConstL = 27;
            targetShowConstB = 48;
            targetShowHorizontalMenuA = TargetRemoveWatermark.Left - margin.Left - targetShowConstL;
            targetShowVerticalMenuA = this.TargetWindow.Height - TargetRemoveWatermark.Top - margin.Bottom - targetShowConstB + baseHorizontalToA;
            Canvas.SetLeft(this.imgRemovewatermark, targetShowHorizontalMenuA);
            // The image is raised 4 above the computed bottom.
            Canvas.SetBottom(this.imgRemovewatermark, targetShowVerticalMenuA + 4);
            // The text's right edge meets the image's left edge.
            Canvas.SetLeft(this.tbRemovewatermark, targetShowHorizontalMenuA - this.tbRemovewatermark.ActualWidth);
            Canvas.SetBottom(this.tbRemovewatermark, targetShowVerticalMenuA + this.imgRemovewatermark.ActualHeight - 17);

            //添加水印
            targetShowConstL = -14;
            targetShowConstB = 36;
            targetShowHorizontalMenuA = TargetWatermark.Left - margin.Left - targetShowConstL;
            targetShowVerticalMenuA = this.TargetWindow.Height - TargetWatermark.Top - margin.Bottom - targetShowConstB + baseHorizontalToA;
            Canvas.SetLeft(this.imgWatermark, targetShowHorizontalMenuA);
            Canvas.SetBottom(this.imgWatermark, targetShowVerticalMenuA);
            // The text is centred on the image's left edge and sits directly above the image.
            Canvas.SetLeft(this.tbWatermark, targetShowHorizontalMenuA - this.tbWatermark.ActualWidth / 2);
            Canvas.SetBottom(this.tbWatermark, targetShowVerticalMenuA + this.imgWatermark.ActualHeight);

            //添加跳转
            targetShowConstL = 10;
            targetShowConstB = 50;
            targetShowHorizontalMenuA = TargetJump.Left - margin.Left - targetShowConstL;
            targetShowVerticalMenuA = this.TargetWindow.Height - TargetJump.Top - margin.Bottom - targetShowConstB + baseHorizontalToA;
            Canvas.SetLeft(this.imgJump, targetShowHorizontalMenuA);
            Canvas.SetBottom(this.imgJump, targetShowVerticalMenuA);
            // The text starts at the image's horizontal centre and sits directly above the image.
            Canvas.SetLeft(this.tbJump, targetShowHorizontalMenuA + this.imgJump.ActualWidth / 2);
            Canvas.SetBottom(this.tbJump, targetShowVerticalMenuA + this.imgJump.ActualHeight);
        }
    }
}
