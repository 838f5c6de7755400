/*
 * Wraps a single control in a ToolStripDropDown so it can be shown as a borderless drop-down. The
 * public constructor puts the content in a fixed-size host item and ties the popup's lifetime to
 * the content's. Before opening, the popup is cancelled if the content is gone. After opening, it
 * tries to take the foreground and moves focus into the content. Visibility changes run a native
 * window animation chosen from the popup's settings or, for SystemDefault, from the system menu
 * settings.
 */
using Zenvitor.Utils.VideoConverter.Global;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Resources;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Custom
{
    public class Popup : ToolStripDropDown
    {
        #region ToolStripDropDownRenderer
        /// <summary>
        /// Professional renderer with RoundedEdges turned on; the private constructor installs it
        /// for every popup.
        /// </summary>
        private class ToolStripDropDownRenderer : ToolStripProfessionalRenderer
        {
            public ToolStripDropDownRenderer()
            {
                RoundedEdges = true;
            }
        }
        #endregion
        #region ToolStripControlHost
        /// <summary>
        /// Shares the framework class's name, so an unqualified ToolStripControlHost inside Popup
        /// means this subclass, while the host field and Host property keep the framework type.
        /// </summary>
        private class ToolStripControlHost:System.Windows.Forms.ToolStripControlHost
        {
            public ToolStripControlHost(Control control,string name = null) : base(control,name)
            {
                // AutoSize off plus copying the control's size keeps the item exactly as large as
                // the content instead of letting the strip measure it.
                AutoSize = false;
                
                Font = Fonts.Font12;
                Margin = Padding = Padding.Empty;
                Size = control.Size;
            }
        }
        #endregion
        #region Fields
        /// <summary>
        /// Resolved once by reflection against a non-public instance field of ToolStripDropDown; it
        /// is null where that field does not exist, which DisplayLocation tolerates.
        /// </summary>
        private static readonly FieldInfo InfoDisplayLocation = typeof(ToolStripDropDown).GetField("displayLocation", BindingFlags.NonPublic | BindingFlags.Instance);
        private readonly System.Windows.Forms.ToolStripControlHost _host;
        private Control _content;
        private IContainer components;
        #endregion
        #region Constructors

        /// <summary>
        /// Shared setup for the public constructor: animation defaults come first, then the
        /// designer wiring of the Opening and Opened handlers, then transparency and renderer
        /// settings.
        /// </summary>
        private Popup()
        {
            ShowingAnimation = PopupAnimations.SystemDefault;
            HidingAnimation = PopupAnimations.SystemDefault;
            AnimationDuration = 100;
           
            InitializeComponent();

            Font = Fonts.Font12;
            DoubleBuffered = ResizeRedraw = true;
            Margin = Padding = Padding.Empty;

            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.Opaque, false);
            AllowTransparency = true;

            Renderer = new ToolStripDropDownRenderer();
        }

        public Popup(Control content):this()
        {
            if (content == null)
                throw new ArgumentNullException("content");

            Content = content;
            _host = new ToolStripControlHost(content);
            Items.Add(Host);

            // When the hosted control is disposed, the popup drops its reference and disposes
            // itself, so the popup does not outlive its content.
            content.Disposed += (sender, e) =>
            {
              
                Content = null;
                Dispose();
            };
        }
        #endregion
        #region Properties
        public Point DisplayLocation
        {
            get
            {
                // Mono's ToolStripDropDown has no displayLocation field: there it reads as empty
                // and setting it does nothing.
                Point? point = InfoDisplayLocation?.GetValue(this) as Point?;
                return point ?? Point.Empty;
            }
            set
            {
                InfoDisplayLocation?.SetValue(this, value);
            }
        }

        public Control Content
        {
            get { return _content; }
            set { _content = value; }
        }

        [DefaultValue(PopupAnimations.SystemDefault)]
        public PopupAnimations ShowingAnimation { get; set; }

        [DefaultValue(PopupAnimations.SystemDefault)]
        public PopupAnimations HidingAnimation { get; set; }

        [DefaultValue(100)]
        public int AnimationDuration { get; set; }

        public System.Windows.Forms.ToolStripControlHost Host
        {
            get { return _host; }
        }
        protected override bool ShowFocusCues
        {
            get { return false; }
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region events
        private void Popup_Opening(object sender, CancelEventArgs e)
        {
            // Opening is cancelled when the content is disposed or being disposed, so a dead
            // control is not shown.
            if (Content.IsDisposed || Content.Disposing)
                e.Cancel = true;
        }

        private void Popup_Opened(object sender, EventArgs e)
        {
            // Failures from reading the handle or from SetForegroundWindow are swallowed so the
            // focus step below still runs.
            try
            {
                var handle = ((Control)sender).Handle;
                NativeMethods.SetForegroundWindow(handle);

            }
            catch
            {
            }
            // Focus moves into the content only if it can take focus and does not already hold it,
            // which leaves an already focused child alone.
            if (Content.CanFocus && !Content.ContainsFocus)
                Content.Focus();

        }
        protected override void OnVisibleChanged(EventArgs e)
        {
            // Only the direction being entered is considered: showing uses ShowingAnimation and
            // hiding uses HidingAnimation, and None on that side goes straight to the base
            // handler.
            if (Visible && ShowingAnimation != PopupAnimations.None ||
               !Visible && HidingAnimation != PopupAnimations.None)
            {
                PopupAnimations useAnimation = Visible ? ShowingAnimation : HidingAnimation;
                if (useAnimation == PopupAnimations.SystemDefault)
                {
                    // SystemDefault is resolved from the system menu settings. For example, with
                    // menu animation on and fade off, showing gives Slide | TopToBottom and hiding
                    // gives Slide | BottomToTop. Fade on gives Blend, and animation off gives
                    // None.
                    if (SystemInformation.IsMenuAnimationEnabled)
                    {
                        useAnimation = SystemInformation.IsMenuFadeEnabled ?
                                       PopupAnimations.Blend :
                                       PopupAnimations.Slide | (Visible ? PopupAnimations.TopToBottom : PopupAnimations.BottomToTop);
                    }
                    else
                    {
                        useAnimation = PopupAnimations.None;
                    }
                }
                // Direction bits alone produce no effect, so AnimateWindow is called only when one
                // of the Center, Slide, Blend or Roll bits is set.
                if ((useAnimation & (PopupAnimations.Center | PopupAnimations.Slide | PopupAnimations.Blend | PopupAnimations.Roll)) == 0)
                    return;

                // 0x10000 is AW_HIDE; only the low 20 bits are window animation flags
                NativeMethods.AnimateWindow(new HandleRef(this, Handle), AnimationDuration,
                                                (NativeMethods.AnimateWindows)((Visible ? 0u : 0x10000u) | (0xFFFFFu & (uint)useAnimation)));
            }
            
            base.OnVisibleChanged(e);
        }
        #endregion
        #region Designer
        private void InitializeComponent()
        {
            SuspendLayout();
            BackgroundImageLayout = ImageLayout.Center;
            Opening += Popup_Opening;
            Opened += Popup_Opened;
            ResumeLayout(false);
        }
        #endregion

    }
}
