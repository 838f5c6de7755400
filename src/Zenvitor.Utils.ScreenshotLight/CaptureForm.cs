using System;
using System.Drawing;
using System.Windows.Forms;
using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.Imaging;
using Zenvitor.Utils.ScreenshotLight.BaseForms;
using Zenvitor.Utils.ScreenshotLight.Controls;
using Zenvitor.Utils.ScreenshotLight.Drawing;

namespace Zenvitor.Utils.ScreenshotLight
{
    /// <summary>
    /// The frozen screen: the user drags out a region (the canvas), edits it with the quick edit
    /// toolbar and outputs it from the right-click menu or the keys (Ctrl+S save as, Ctrl+C copy,
    /// Enter or double-click save to the last folder and copy, Esc cancel). In region mode (the
    /// recorder's region selection) the toolbar is not shown and Enter, double-click or the
    /// setting window's OK accept the region.
    /// </summary>
    internal class CaptureForm : BaseForm
    {
        private readonly CaptureSurface surface;
        private readonly QuickEditDrawTool toolbar = new QuickEditDrawTool();
        private readonly ContextMenuStrip menu = new ContextMenuStrip();
        private readonly bool regionMode;
        private ISelectRegionSettingWindow settingWindow;
        private bool selecting;
        private Point selectStart;

        public CaptureForm(CaptureSurface surface, bool regionMode)
        {
            this.surface = surface;
            this.regionMode = regionMode;
            FormBorderStyle = FormBorderStyle.None;
            StartPosition = FormStartPosition.Manual;
            Bounds = SystemInformation.VirtualScreen;
            TopMost = true;
            ShowInTaskbar = false;
            KeyPreview = true;

            surface.Dock = DockStyle.Fill;
            surface.SetCanvasRect(Rectangle.Empty);
            surface.MouseDown += OnSurfaceMouseDown;
            surface.MouseMove += OnSurfaceMouseMove;
            surface.MouseUp += OnSurfaceMouseUp;
            surface.SurfaceMessage += OnSurfaceMessage;
            Controls.Add(surface);

            toolbar.Visible = false;
            toolbar.Surf = surface;
            toolbar.ShowFinish = true;
            toolbar.Finished += (o, e) => Finish();
            Controls.Add(toolbar);
            toolbar.BringToFront();

            AddMenuItem("CommSaveAs", () => SaveAs());
            AddMenuItem("CommQuickSave", () => SaveToLastFolder());
            AddMenuItem("CommCopy", () => CopyToClipboard());
            AddMenuItem("CommPin", () => { if (Pin()) Close(); });
            AddMenuItem("CommPrint", () => Export(new PrintDestionation()));
            AddMenuItem("CommUpload", () => Export(new ShareDestionation(ShareDestionation.ShareDest.Cloud) { CallerForm = this }));
            AddMenuItem("CommEmail", () => Export(new EmailDestionation()));
            AddMenuItem("CommCancel", Close);
        }

        public CaptureSurface Surface
        {
            get { return surface; }
        }

        public QuickEditDrawTool Toolbar
        {
            get { return toolbar; }
        }

        /// <summary>The canvas in screen coordinates.</summary>
        public Rectangle SelectedScreenRegion
        {
            get
            {
                Rectangle rect = surface.CanvasRectangle;
                rect.Offset(Bounds.Location);
                return rect;
            }
        }

        /// <summary>Path of the last file saved from this capture.</summary>
        public string SavedPath { get; private set; }

        public void AttachSettingWindow(ISelectRegionSettingWindow window)
        {
            settingWindow = window;
            // Owned by the (topmost) capture form, so the window stays above it; its ratio lock
            // holds the canvas's sides in proportion while a handle is dragged.
            window.OwnerForm = this;
            surface.LockRatio = window.IsLockedRatio;
            window.IsLockedRatioChanged += () => surface.LockRatio = window.IsLockedRatio;
            window.OkButtonClicked += () => { DialogResult = DialogResult.OK; };
            window.CloseButtonClicked += () => { DialogResult = DialogResult.Cancel; };
            window.SelectedRegionChanged += () =>
            {
                if (window.SelectedRegion != SelectedScreenRegion && !window.SelectedRegion.IsEmpty)
                {
                    Rectangle rect = window.SelectedRegion;
                    rect.Offset(-Bounds.X, -Bounds.Y);
                    SelectCanvas(rect);
                }
            };
        }

        /// <summary>Makes rect (client coordinates) the selected region.</summary>
        public void SelectCanvas(Rectangle rect)
        {
            surface.SetCanvasRect(rect);
            surface.SetImage(rect);
            OnCanvasChanged();
        }

        #region selecting the region

        private void OnSurfaceMouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left && surface.CanvasRectangle.IsEmpty)
            {
                selecting = true;
                selectStart = e.Location;
            }
        }

        private void OnSurfaceMouseMove(object sender, MouseEventArgs e)
        {
            if (selecting)
            {
                surface.SetCanvasRect(GuiRectangle.GetGuiRectangle(selectStart.X, selectStart.Y, e.X - selectStart.X, e.Y - selectStart.Y));
            }
        }

        private void OnSurfaceMouseUp(object sender, MouseEventArgs e)
        {
            if (!selecting)
            {
                return;
            }
            selecting = false;
            Rectangle rect = GuiRectangle.GetGuiRectangle(selectStart.X, selectStart.Y, e.X - selectStart.X, e.Y - selectStart.Y);
            if (rect.Width < surface.MinSize || rect.Height < surface.MinSize)
            {
                // A click without a drag takes the whole screen.
                rect = new Rectangle(Point.Empty, ClientSize);
            }
            SelectCanvas(rect);
        }

        private void OnSurfaceMessage(object sender, SurfaceMessageEventArgs e)
        {
            switch (e.MessageType)
            {
                case SurfaceMessageType.CanvasChanged:
                case SurfaceMessageType.CanvasEndDrag:
                    OnCanvasChanged();
                    break;
                case SurfaceMessageType.CanvasBeginDrag:
                    toolbar.Visible = false;
                    break;
                case SurfaceMessageType.CloseCaptureQuickMenu:
                    if (!regionMode)
                    {
                        string[] xy = e.Message.Split(',');
                        menu.Show(surface, new Point(int.Parse(xy[0]), int.Parse(xy[1])));
                    }
                    break;
                case SurfaceMessageType.ClearCanvasCapture:
                    if (surface.CanvasRectangle.IsEmpty)
                    {
                        Close();
                    }
                    else
                    {
                        surface.DrawingMode = DrawingModes.None;
                        surface.SetCanvasRect(Rectangle.Empty);
                        toolbar.Visible = false;
                    }
                    break;
                case SurfaceMessageType.DoubleClickOnCanvasCapture:
                    Finish();
                    break;
            }
        }

        private void OnCanvasChanged()
        {
            Rectangle canvas = surface.CanvasRectangle;
            if (settingWindow != null)
            {
                settingWindow.SelectedRegion = SelectedScreenRegion;
                if (!settingWindow.Visible)
                {
                    settingWindow.Show();
                }
            }
            if (regionMode || canvas.IsEmpty)
            {
                return;
            }
            // Below the canvas when it fits, else above it, else inside its bottom.
            int y = canvas.Bottom + 4;
            toolbar.Inverse = false;
            if (y + QuickEditDrawTool.HighHeight > ClientSize.Height)
            {
                toolbar.Inverse = canvas.Top - 4 - toolbar.Height >= 0;
                y = toolbar.Inverse ? canvas.Top - 4 - toolbar.Height : canvas.Bottom - toolbar.Height - 4;
            }
            int x = Math.Max(0, Math.Min(canvas.Right - toolbar.Width, ClientSize.Width - toolbar.Width));
            toolbar.Location = new Point(x, y);
            toolbar.Visible = true;
        }

        #endregion

        #region outputs

        /// <summary>Unregistered users' outputs carry the trial watermark.</summary>
        private bool Export(IDestionation destination)
        {
            if (surface.CanvasRectangle.IsEmpty)
            {
                return false;
            }
            if (surface.CanvasRectangle != surface.ImageRectangle)
            {
                surface.SetImage(surface.CanvasRectangle);
            }
            using (destination)
            {
                return destination.Export(surface, !Initialization.IsRegistered);
            }
        }

        private void OnSaved(string path)
        {
            SavedPath = path;
            Screenshot.OnScreenshotFileSavedCallback?.Invoke(path);
        }

        /// <summary>Saves to the path; its folder and format become the last used ones.</summary>
        public bool SaveToFile(string path)
        {
            if (!Export(new FileDestination(path)))
            {
                return false;
            }
            AppConfig.OutputLastSaveDir = System.IO.Path.GetDirectoryName(path);
            AppConfig.OutputLastSaveFormat = OutputSettings.GetFormatFromFileName(path).ToString();
            OnSaved(path);
            return true;
        }

        /// <summary>
        /// Saves to the host's auto-save folder in its format, or, once a "save as" has picked
        /// one, to the last folder in the last format.
        /// </summary>
        public bool SaveToLastFolder()
        {
            if (string.IsNullOrEmpty(AppConfig.OutputLastSaveDir))
            {
                var autoSave = new FileDestination();
                if (!Export(autoSave))
                {
                    return false;
                }
                OnSaved(autoSave.FullPath);
                return true;
            }
            var destination = new LastSaveFileDestionation();
            if (!Export(destination))
            {
                return false;
            }
            OnSaved(destination.SavedPath);
            return true;
        }

        private void SaveAs()
        {
            using (var dialog = new SaveFileDialog())
            {
                dialog.Filter = "PNG|*.png|JPG|*.jpg|BMP|*.bmp|GIF|*.gif|TIFF|*.tiff";
                dialog.FileName = surface.ImageName;
                dialog.InitialDirectory = string.IsNullOrEmpty(AppConfig.OutputLastSaveDir) ? FileDirectoryProcessor.AutoSaveDirectory : AppConfig.OutputLastSaveDir;
                if (dialog.ShowDialog(this) == DialogResult.OK && SaveToFile(dialog.FileName))
                {
                    Close();
                }
            }
        }

        /// <summary>Puts the image (watermarked when not registered) on the clipboard.</summary>
        public bool CopyToClipboard()
        {
            if (surface.CanvasRectangle.IsEmpty)
            {
                return false;
            }
            if (surface.CanvasRectangle != surface.ImageRectangle)
            {
                surface.SetImage(surface.CanvasRectangle);
            }
            ISurface output = Initialization.IsRegistered ? surface : WaterMarkHelper.CreateSurfaceWithWaterMark(surface);
            using (Image image = output.GetImageForExport())
            {
                Clipboard.SetImage(image);
            }
            if (output != surface)
            {
                output.Dispose();
            }
            return true;
        }

        /// <summary>Pins the image on the screen where the canvas is.</summary>
        public bool Pin()
        {
            return Export(new ScreenPasteDestionation { ImageRect = SelectedScreenRegion });
        }

        private void Finish()
        {
            if (regionMode)
            {
                DialogResult = DialogResult.OK;
                return;
            }
            if (SaveToLastFolder())
            {
                CopyToClipboard();
                Close();
            }
        }

        #endregion

        private void AddMenuItem(string langKey, Action action)
        {
            menu.Items.Add(Lang.Get(langKey), null, (o, e) => action());
        }

        protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
        {
            if (!surface.KeysLocked)
            {
                switch (keyData)
                {
                    case Keys.Escape:
                        Close();
                        return true;
                    case Keys.Enter:
                        Finish();
                        return true;
                    case Keys.Control | Keys.Z:
                        surface.Undo();
                        return true;
                    case Keys.Control | Keys.C:
                        if (!regionMode && CopyToClipboard()) Close();
                        return true;
                    case Keys.Control | Keys.S:
                        if (!regionMode) SaveAs();
                        return true;
                }
                if (surface.ProcessCmdKey(keyData))
                {
                    OnCanvasChanged();
                    return true;
                }
            }
            return base.ProcessCmdKey(ref msg, keyData);
        }
    }
}
