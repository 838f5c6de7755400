/*
 * A floating tool panel for drawing tools, kept beside the edit region of the view model's
 * EditWindow and owned by that window. It mirrors the view model's edit mode, line thickness and
 * font size onto its buttons through PropertyChanged. It hands placement and display callbacks
 * back to the view model. A 100 ms timer fades it to 20% opacity when idle, and key presses are
 * forwarded to the edit window. Ownership of MainWindow and the opener window is rewired whenever
 * the edit window is shown, hidden or closed.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.LightEditorPro;
using Zenvitor.ScreenRecorderPro3.Components;
using Zenvitor.ScreenRecorderPro3.Controls;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Recording.Edit;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.Views
{
    /// <summary>
    /// RecEditBoxWindow.xaml 的交互逻辑
    /// </summary>
    public partial class RecEditBoxWindow : Window
    {
        /// <summary>
        /// Ticks every 100 ms. opacityTickCount counts idle ticks toward the fade at 20 ticks (2
        /// s). isChoosingColor pauses that count while the color dialog is open.
        /// </summary>
        private DispatcherTimer opacityTimer = new DispatcherTimer();
        private int opacityTickCount;
        private bool isChoosingColor;

        /// <summary>
        /// Null when DataContext is missing or of another type; OnLoaded then skips all view-model
        /// wiring.
        /// </summary>
        private RecEditBoxWindowViewModel VM => this.DataContext as RecEditBoxWindowViewModel;

        public RecEditBoxWindow()
        {
            this.InitializeComponent();

            this.FontFamily = MediaFonts.FontFamilyDefault;
            // The panel stays above other windows except when the app runs in debug mode.
            this.Topmost = !App.IsDebugMode;

            this.opacityTimer.Interval = TimeSpan.FromMilliseconds(100);
            this.opacityTimer.Tick += this.OnOpacityTimerTick;

            this.Loaded += this.OnLoaded;
            this.IsVisibleChanged += this.OnIsVisibleChanged;

            // Transparency is enabled only off Windows 10. WPF only accepts AllowsTransparency
            // before the window is first shown, so it must be set here in the constructor.
            if (!AppSettings.IsWin10)
            {
                this.AllowsTransparency = true;
            }
        }

        protected override void OnMouseLeftButtonDown(MouseButtonEventArgs e)
        {
            base.OnMouseLeftButtonDown(e);
            // DragMove throws unless the left button is down, so a click on empty panel area drags
            // the window and nothing else does.
            if(e.LeftButton == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            // Alt+F4 and the maximize box are turned off at the native level, so the panel can't
            // be closed or maximized by the user this way.
            WindowExt.DisableAltF4(this);
            WindowExt.DisableMaxmizebox(this, true);

            if (this.VM != null)
            {
                if (this.VM.EditWindow != null)
                {
                    // Making the edit window the owner keeps this panel above it and ties the
                    // panel's lifetime to it.
                    this.Owner = this.VM.EditWindow;
                    this.VM.PropertyChanged += this.OnVMPropertyChanged;
                    this.VM.EditWindow.ContentRendered += this.OnVMEditWindowShown;
                    this.VM.EditWindow.IsVisibleChanged += this.OnVMEditWindowVisibleChanged;
                    this.VM.EditWindow.Closed += this.OnVMEditWindowClosed;
                    this.VM.EditWindow.ChangeEditModeByKey += this.OnVMEditWindowChangeEditModeByKey;
                }
                // The view model gets these callbacks so it can reposition the panel and toggle
                // its display itself.
                this.VM.UpdatePlacementHander = UpdateWindowLocation;
                this.VM.SetDisplay = SetDisplay;
                this.VM.UpdateWindowRect += this.OnUpdateWindowRect;

               
                if (this.VM.EditWindow != null)
                {
                    // Initial placement is computed against the edit window's current edit region.
                    UpdateWindowLocation(this.VM.EditWindow.EditRegion);
                }
                // Order matters: OnVMRecEditModeChanged sets miThicknessFill's visibility, and
                // UpdateSelectedLineThickness reads it to decide whether "Fill" is allowed.
                this.OnVMRecEditModeChanged();
                this.UpdateSelectedLineThickness();

                // Each header is the size's string form; OnFontSizeMenuItemClick later passes that
                // header string straight to SetFontSizeCommand.
                foreach (var size in this.VM.SupportedFontSizes)
                {
                    this.fontsMenu.Items.Add(new MenuItemEx
                    {
                        Header = size.ToString(),
                        IsCheckable = false,
                    });
                }
                this.UpdateSelectedFontSize();
            }

            // Removed again in OnClosed. The direct call fills the tooltips for the current
            // language right away.
            Localization.Localization.LanguageChanged += this.OnLanguageChanged;
            this.OnLanguageChanged();
        }

        private void OnVMEditWindowChangeEditModeByKey(EditMode arg1, bool arg2)
        {
            
        }

        /// <summary>
        /// Showing the panel restores full opacity and starts a fresh 2 s fade countdown. Hiding it
        /// stops the timer so no ticks run while it is invisible.
        /// </summary>
        private void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.IsVisible)
            {
                this.Opacity = 1;
                this.StartOpacityTick();
            }
            else
            {
                this.opacityTimer.Stop();
            }
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            Localization.Localization.LanguageChanged -= this.OnLanguageChanged;
        }

        /// <summary>
        /// The first render starts the fade countdown and sets the panel's display on through
        /// WindowHelper.
        /// </summary>
        protected override void OnContentRendered(EventArgs e)
        {
            base.OnContentRendered(e);
            this.StartOpacityTick();

            SetDisplay(true);
        }

        protected override void OnPreviewKeyDown(KeyEventArgs e)
        {
            base.OnPreviewKeyDown(e);
            // The edit window decides whether the key is consumed. Its result marks the event
            // handled so this panel's controls don't also act on it. With no view model or edit
            // window the key passes through unhandled.
            e.Handled=this.VM?.EditWindow?.CallKeyDown(e)??false;
        }

        protected override void OnPreviewKeyUp(KeyEventArgs e)
        {
            base.OnPreviewKeyUp(e);
            // Key up is forwarded but never marked handled.
            this.VM?.EditWindow?.CallKeyUp(e);
        }

        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            // Starting at 18 of 20 makes the panel fade about 200 ms (two ticks) after the pointer
            // leaves, instead of the full 2 s.
            this.opacityTickCount = 18;
            this.opacityTimer.Start();
        }

        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            // While the pointer is over the panel it stays fully opaque. The countdown only
            // resumes on mouse leave, a visibility change or a render.
            this.opacityTimer.Stop();
            this.Opacity = 1;
        }

        /// <summary>
        /// Passes this window's native handle and the flag to WindowHelper; the view model calls
        /// this too, through its SetDisplay delegate.
        /// </summary>
        public void SetDisplay(bool visbility)
        {
            Helpers.WindowHelper.IsWindowSetDisplay(WindowExt.GetHandle(this), visbility);
        }
        /// <summary>
        /// Rewires window ownership from the edit window's visibility and recording state. If the
        /// edit window is visible while recording, MainWindow and the opener become owned by it. If
        /// it is visible but not recording, MainWindow loses its owner at both the native and WPF
        /// level. If it is hidden, MainWindow is also made topmost only while VM.IsRecording. In
        /// every non-recording path the opener is released only when it is a RecordingFloatWindow.
        /// </summary>
        public void SetOwner()
        {
            if (this.VM.EditWindow.IsVisible)
            {
                if (UIRecOptions.Instance.IsRecording)
                {
                    MainWindow.Instance.Owner = this.VM.EditWindow;
                    if (this.VM.Opener != null)
                    {
                        this.VM.Opener.Owner = this.VM.EditWindow;
                        // Owner was just set to the edit window, so this focuses the edit window.
                        this.VM.Opener.Owner.Focus();
                    }
                }
                else
                {
                    WindowExt.SetOwner(MainWindow.Instance,IntPtr.Zero);
                    MainWindow.Instance.Owner = null;
                    if (this.VM.Opener != null && this.VM.Opener is RecordingFloatWindow)
                    {
                        this.VM.Opener.Owner = null;
                    }
                }
            }
            else
            {
                MainWindow.Instance.Topmost = this.VM.IsRecording;
                WindowExt.SetOwner(MainWindow.Instance, IntPtr.Zero);
                MainWindow.Instance.Owner = null;
                if (this.VM.Opener != null && this.VM.Opener is RecordingFloatWindow)
                {
                    this.VM.Opener.Owner = null;
                }
            }
        }

        /// <summary>
        /// Resetting to 0 gives the full 20 ticks (2 s) before fading.
        /// </summary>
        private void StartOpacityTick()
        {
            this.opacityTickCount = 0;
            this.opacityTimer.Start();
        }

        private void OnOpacityTimerTick(object sender, EventArgs e)
        {
            // While the font menu, the thickness menu or the color dialog is open, the timer keeps
            // ticking but the count doesn't advance, so the fade resumes where it stopped once
            // they close.
            if (!this.fontsMenu.IsOpen && !this.thickMenu.IsOpen && !this.isChoosingColor)
            {
                this.opacityTickCount++;
                // 20 ticks × 100 ms = 2 s of idle time. After fading, the timer stops until a
                // visibility change, render or mouse leave restarts it.
                if (this.opacityTickCount >= 20)
                {
                    this.Opacity = 0.2;
                    this.opacityTimer.Stop();
                    this.opacityTickCount = 0;
                }
            }
        }

        /// <summary>
        /// Detaches the font button's context menu once fontsMenu initializes, so right-click
        /// doesn't open it; btnEditFont_Click opens fontsMenu explicitly instead.
        /// </summary>
        private void fontsMenu_Initialized(object sender, EventArgs e)
        {
            this.btnEditFont.ContextMenu = null;
        }

        private void btnEditFont_Click(object sender, RoutedEventArgs e)
        {
            // The menu opens to the right of the button rather than at the pointer.
            this.fontsMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Right;
            this.fontsMenu.PlacementTarget = this.btnEditFont;
            this.fontsMenu.IsOpen = true;
        }

        private void btnEditColor_Click(object sender, RoutedEventArgs e)
        {
            // Finds the top-center of the color button in window coordinates, then adds the
            // window's Left/Top to get a screen position in device-independent units. For example,
            // a 32-wide button at (100, 8) in a window at (500, 300) gives (616, 308). That value
            // is converted to device pixels for the WinForms dialog's CenterLocation.
            var p = this.btnEditColor.TransformToAncestor(this).Transform(new Point(this.btnEditColor.ActualWidth / 2, 0));
            var x = (int)CoordinateHelper.ToDeviceDependent(p.X + this.Left);
            var y = (int)CoordinateHelper.ToDeviceDependent(p.Y + this.Top);

            // The flag pauses the fade while the modal dialog is open; finally clears it even if
            // the dialog throws.
            this.isChoosingColor = true;
            try
            {
                var dlg = new CustomColorDialog
                {
                    CenterLocation = new System.Drawing.Point(x, y),
                };
                if (dlg.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // Only the RGB channels are taken; Color.FromRgb makes the result fully
                    // opaque.
                    this.VM.SelectedColor = Color.FromRgb(dlg.Color.R, dlg.Color.G, dlg.Color.B);
                }
            }
            finally
            {
                this.isChoosingColor = false;
            }
        }

        private void thickMenu_Initialized(object sender, EventArgs e)
        {
            this.btnEditThickness.ContextMenu = null;
        }

        private void btnEditThickness_Click(object sender, RoutedEventArgs e)
        {
            this.thickMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Right;
            this.thickMenu.PlacementTarget = this.btnEditThickness;
            this.thickMenu.IsOpen = true;
        }

        private void OnFontSizeMenuItemClick(object sender, RoutedEventArgs e)
        {
            // The header is the string added in OnLoaded. It is null when the sender isn't a
            // MenuItem.
            this.VM.SetFontSizeCommand.Execute((sender as MenuItem)?.Header);
        }

        /// <summary>
        /// After the edit window closes, this panel drops it as owner, and MainWindow's topmost
        /// state follows VM.IsRecording. MainWindow's owner is cleared, and so is the opener's when
        /// it is a RecordingFloatWindow. Only the show and visibility subscriptions are removed
        /// here.
        /// </summary>
        private void OnVMEditWindowClosed(object sender, EventArgs e)
        {
            this.Owner = null;
            MainWindow.Instance.Topmost = this.VM.IsRecording;
            MainWindow.Instance.Owner = null;
            if (this.VM.Opener != null && this.VM.Opener is RecordingFloatWindow)
            {
                this.VM.Opener.Owner = null;
            }
            this.VM.EditWindow.ContentRendered -= this.OnVMEditWindowShown;
            this.VM.EditWindow.IsVisibleChanged -= this.OnVMEditWindowVisibleChanged;
        }

        private void OnVMEditWindowVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Every show or hide of the edit window re-evaluates ownership.
            this.SetOwner();
        }

        /// <summary>
        /// Maps view-model property names to UI refreshes. A mode change also refreshes thickness,
        /// because whether "Fill" is available depends on the mode.
        /// </summary>
        private void OnVMPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(this.VM.SelectedFontSize):
                    this.UpdateSelectedFontSize();
                    break;

                case nameof(this.VM.LineThickness):
                    this.UpdateSelectedLineThickness();
                    break;

                case nameof(this.VM.RecEditMode):
                    this.OnVMRecEditModeChanged();
                    this.UpdateSelectedLineThickness();
                    break;
            }
        }

        /// <summary>
        /// Matches the recording branch of SetOwner, applied when the edit window first renders.
        /// </summary>
        private void OnVMEditWindowShown(object sender, EventArgs e)
        {
            if (UIRecOptions.Instance.IsRecording)
            {
                MainWindow.Instance.Owner = this.VM.EditWindow;
                if (this.VM.Opener != null)
                {
                    this.VM.Opener.Owner = this.VM.EditWindow;
                    this.VM.Opener.Owner.Focus();
                }
            }
        }

        private void OnVMRecEditModeChanged()
        {
            // Text and Index modes show the font-size button; every other mode shows the thickness
            // button instead. Thickness is disabled in None (cursor) mode. The Fill item appears
            // only for Rectangle and Ellipse. Each tool button is checked only when its own mode
            // is active.
            var isTextOrIndex = this.VM.RecEditMode == EditMode.Text || this.VM.RecEditMode == EditMode.Index;
            
            this.btnEditFont.Visibility = isTextOrIndex ? Visibility.Visible : Visibility.Collapsed;
            this.btnEditThickness.Visibility = this.btnEditFont.Visibility== Visibility.Visible? Visibility.Collapsed:Visibility.Visible;
            this.btnEditThickness.IsEnabled = this.VM.RecEditMode != EditMode.None;
            this.miThicknessFill.Visibility = this.VM.RecEditMode == EditMode.Rectangle || this.VM.RecEditMode == EditMode.Ellipse ? Visibility.Visible : Visibility.Collapsed;
            this.btnCursor.IsChecked = this.VM.RecEditMode == EditMode.None;
            this.btnEditBrush.IsChecked = this.VM.RecEditMode== EditMode.Brush;
            this.btnEditHighlighter.IsChecked = this.VM.RecEditMode == EditMode.Highlighter;
            this.btnEditLine.IsChecked = this.VM.RecEditMode == EditMode.Line;
            this.btnEditArrow.IsChecked = this.VM.RecEditMode == EditMode.Arrow;
            this.btnEditRect.IsChecked = this.VM.RecEditMode == EditMode.Rectangle;
            this.btnEditEllipse.IsChecked = this.VM.RecEditMode == EditMode.Ellipse;
            this.btnEditIndex.IsChecked = this.VM.RecEditMode == EditMode.Index;
            this.btnEditText.IsChecked = this.VM.RecEditMode == EditMode.Text;
        }

        private void UpdateSelectedLineThickness()
        {
            // "Fill" is only valid while the Fill item is visible. For example, switching from
            // Rectangle with Fill to Line hides it, so the thickness falls back to "Middle" in the
            // view model before the icons are chosen.
            if(this.miThicknessFill.Visibility == Visibility.Collapsed
                && this.VM.LineThickness == "Fill")
            {
                this.VM.LineThickness = "Middle";
            }
            // Each known value picks its normal, hover and pressed SVG icons; an unknown value
            // leaves the button's images as they were.
            switch (this.VM.LineThickness)
            {
                case "Thin":
                    this.btnEditThickness.SetImages(
                        ImageResFileHelper.GetSvgImage("rSmallBord"),
                        ImageResFileHelper.GetSvgImage("rSmallBordHover"),
                        ImageResFileHelper.GetSvgImage("rSmallBordDown")
                        );
                    break;
                case "Middle":
                    this.btnEditThickness.SetImages(
                        ImageResFileHelper.GetSvgImage("rMidBord"),
                        ImageResFileHelper.GetSvgImage("rMidBordHover"),
                        ImageResFileHelper.GetSvgImage("rMidBordDown")
                        );
                    break;
                case "Thick":
                    this.btnEditThickness.SetImages(
                        ImageResFileHelper.GetSvgImage("rBigBord"),
                        ImageResFileHelper.GetSvgImage("rBigBordHover"),
                        ImageResFileHelper.GetSvgImage("rBigBordDown")
                        );
                    break;
                case "Fill":
                    this.btnEditThickness.SetImages(
                        ImageResFileHelper.GetSvgImage("rFillBord"),
                        ImageResFileHelper.GetSvgImage("rFillBordHover"),
                        ImageResFileHelper.GetSvgImage("rFillBordDown")
                        );
                    break;

            }
        }

        private void UpdateSelectedFontSize()
        {
            this.tbEditFont.Text = this.VM.SelectedFontSize.ToString();
        }

        /// <summary>
        /// A zero-width RectangleEdit means no saved position, so one is computed from editRect;
        /// otherwise the saved top-left from OnUpdateWindowRect is restored. The computed spot
        /// starts 12 units right of the edit region, bottom-aligned with it. If that overflows the
        /// working area's right edge minus 10, the panel moves inside the region. For example, with
        /// editRect.Right 1880, a width of 48 and working right 1920: x = 1892, 1940 &gt; 1910, so
        /// x = 1880 - 48 + 10 = 1842.
        /// </summary>
        private void UpdateWindowLocation(Rect editRect)
        {
            if(this.VM.RectangleEdit.Width==0)
            {
                // Working area of the screen holding this window, converted to device-independent
                // units so it matches Left/Top and editRect.
                var workingArea = CoordinateHelper.ToDeviceIndependent(ScreenHelper.GetHandleInsideScreenWorkingArea(WindowExt.GetHandle(this)));
                var x = editRect.Right + 12;
                var y = editRect.Bottom - this.ActualHeight + 2.8;


                if ((x + this.ActualWidth) > workingArea.Right -10)
                {
                    x = editRect.Right - this.ActualWidth+10;
                }

                var floatWindow = ViewModelLocator.Instance.Float.FloatDialogWindow;

                // When the float dialog window is visible, the panel sits just above it. If the
                // panel would then overlap the edit region, it moves to the float window's right
                // edge, clamped so it stays inside the working area's right side.
                if (floatWindow?.IsVisible == true)
                {
                    var floatWindowRect = WindowExt.GetBounds(floatWindow);
                    y = floatWindowRect.Top - this.ActualHeight + 0;
                    if (new Rect(x, y, this.ActualWidth, this.ActualHeight).IntersectsWith(floatWindowRect))
                    {
                        y = floatWindowRect.Top - this.ActualHeight + 0;
                    }

                    if (new Rect(x, y, this.ActualWidth, this.ActualHeight).IntersectsWith(editRect))
                    {
                        x = floatWindowRect.Right;

                        if (x + this.ActualWidth > workingArea.Right)
                        {
                            x = workingArea.Right - this.ActualWidth;
                        }
                    }
                }

                // Vertical clamps run top first, then bottom, so the bottom rule (keeping a
                // 70-unit gap above the working area's bottom) wins when both apply.
                if (y < workingArea.Top)
                {
                    y = workingArea.Top;
                }
                if (y + this.ActualHeight > workingArea.Bottom - 70)
                {
                    y = workingArea.Bottom - this.ActualHeight - 70;
                }

                this.Left = x;
                this.Top = y;
            }
            else
            {
                this.Left = this.VM.RectangleEdit.X;
                this.Top = this.VM.RectangleEdit.Y;
            }
        }

        /// <summary>
        /// Saves the current bounds into RectangleEdit; its non-zero width then makes
        /// UpdateWindowLocation restore this exact spot. Triggered by the view model's
        /// UpdateWindowRect event.
        /// </summary>
        private void OnUpdateWindowRect()
        {
            this.VM.RectangleEdit = new Rect(this.Left, this.Top, this.ActualWidth, this.ActualHeight);
        }

        /// <summary>
        /// Rebuilds tooltips in the current language, each with its keyboard shortcut appended; the
        /// color tooltip has none. Called on load and on every language change.
        /// </summary>
        private void OnLanguageChanged()
        {
            this.tpEditCursor.Content = Localization.Localization.Get("MouseCursor") + "(Alt+M)";
            this.tpEditPencil.Content = Localization.Localization.Get("EditPencil") + "(Alt+P)";
            this.tpEditHighLight.Content = Localization.Localization.Get("EditHighLight") + "(Alt+H)";
            this.tpEditRect.Content = Localization.Localization.Get("EditRectangle") + "(Alt+R)";
            this.tpEditEllipse.Content = Localization.Localization.Get("EditEllipse") + "(Alt+E)";
            this.tpEditLine.Content = Localization.Localization.Get("EditLine") + "(Alt+L)";
            this.tpEditArrow.Content = Localization.Localization.Get("EditArrow") + "(Alt+A)";
            this.tpEditIndex.Content = Localization.Localization.Get("EditIndex") + "(Alt+O)";
            this.tpEditText.Content = Localization.Localization.Get("EditText") + "(Alt+I)";
            this.tpEditWhiteBoard.Content = Localization.Localization.Get("WhiteBoard") + "(Alt+W)";
            this.tpEditColor.Content = Localization.Localization.Get("Color");
            this.tpEditUndo.Content = Localization.Localization.Get("EditUndo") + "(Ctrl+Z)";
            this.tpEditClear.Content = Localization.Localization.Get("EditClear") + "(Alt+C)";
        }

        /// <summary>
        /// Sends usage data only, keyed by the clicked control's Name; mode changes happen
        /// elsewhere. Names not listed are ignored.
        /// </summary>
        private void btnButton_Click(object sender, RoutedEventArgs e)
        {
            if (sender is Control s) {

                switch (s.Name) {
                    case "btnClose":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "close");
                        break;
                    case "btnCursor":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "pointer");
                        break;
                    case "btnEditBrush":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "pen");
                        break;
                    case "btnEditHighlighter":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "highlight");
                        break;
                    case "btnEditLine":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "line");
                        break;
                    case "btnEditArrow":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "arrow");
                        break;
                    case "btnEditRect":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "rectangle");
                        break;
                    case "btnEditEllipse":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "oval");
                        break;
                    case "btnEditIndex":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "num");
                        break;
                    case "btnEditText":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "text");
                        break;
                    case "btnEditBoard":
                        // The whiteboard click is reported only while btnEditBoard.IsChecked is
                        // false when this handler runs.
                        if (!this.btnEditBoard.IsChecked)
                        {
                            WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "whiteboard");
                        }
                        break;
                    case "btnUndo":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click,"Revoke");
                        break;
                    case "btnClear":
                        WpsBehavior.SubmitWpsBehaviorData(WPSSendEvent.apowerrec_markpanel, WpsSendKey.click, "Clear");
                        break;
                }

            }
        }
    }
}
