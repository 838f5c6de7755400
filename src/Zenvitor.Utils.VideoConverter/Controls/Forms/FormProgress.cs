/*
 * Shows a progress dialog that runs a caller-supplied Task and closes itself with a DialogResult
 * that reflects how the task ended. The caller must set Task to a not-yet-started task before
 * showing the form. OnShown checks that it is set and calls StartTask, which registers a
 * continuation on the UI context and then starts the task. Information, Progress and Style raise
 * change notifications through SetProperty, so the designer bindings refresh the label and
 * progress bar. Both the title-bar close button and the Cancel button cancel the shared
 * Cancellation source.
 */
using Zenvitor.Utils.VideoConverter.Controls.Common;
using Zenvitor.Utils.VideoConverter.Controls.Forms.Base;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using Zenvitor.Utils.VideoConverter.Infrastructure.Extension;
using Zenvitor.Utils.VideoConverter.Infrastructure.Helper;
using Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.IconPack;
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoConverter.Controls.Forms
{
    public partial class FormProgress : FormBase
    {
        public FormProgress()
        {
            Cancellation = new CancellationTokenSource();

            InitializeComponent();
            BindingControlData();

            // LoadText uses this key to set the window title, and a null or whitespace key keeps
            // whatever Text the caller set.
            TextLanguageKey = "loading";
        }

        #region 属性

        public string TextLanguageKey { get; set; }


        /// <summary>
        /// StartTask calls Start on this task, so it must be unstarted, because Task.Start throws
        /// on a running or finished task.
        /// </summary>
        public Task Task { get; set; }

        /// <summary>
        /// This token is passed to the completion continuation, so cancelling it stops that
        /// continuation from running. The task's own work stops only if it checks this token.
        /// </summary>
        public CancellationTokenSource Cancellation { get; }

        private string _information;
        public string Information
        {
            get { return _information; }
            set { this.SetProperty(ref _information, value, () => Information); }
        }

        private int _progress;
        /// <summary>
        /// Bound to progressBar.Value, whose Maximum is 10000, so 2500 fills a quarter of the bar;
        /// keep values within 0 to 10000.
        /// </summary>
        public int Progress
        {
            get { return _progress; }
            set { this.SetProperty(ref _progress, value, () => Progress); }
        }

        private ProgressBarStyle _style;
        /// <summary>
        /// Bound to progressBar.Style, so setting Marquee switches the bar to indeterminate display
        /// while work has no measurable progress.
        /// </summary>
        public ProgressBarStyle Style
        {
            get { return _style; }
            set { this.SetProperty(ref _style, value, () => Style); }
        }

        #endregion

        #region 数据绑定

        /// <summary>
        /// 界面控件的数据绑定
        /// </summary>
        private void BindingControlData()
        {
            WindowStateChanged += (sender, args) =>
            {
                // Minimized is skipped so the max/restore check box keeps its last state; it then
                // shows the restore image only when the form is maximized.
                if (args.NewData != FormWindowState.Minimized)
                    chkMax.SetChecked(args.NewData == FormWindowState.Maximized, false);
            };
        }

        #endregion

        #region 自定义方法

        /// <summary>
        /// 开始执行任务，并且注册任务完成时的后续事件
        /// </summary>
        protected virtual void StartTask()
        {
            Task.ContinueWith(task =>
            {
                // The order of checks matters because IsCompleted is also true for canceled and
                // faulted tasks: canceled gives Cancel, faulted gives Abort, and success gives OK.
                DialogResult = task.IsCanceled ? DialogResult.Cancel :
                    task.IsFaulted ? DialogResult.Abort :
                    task.IsCompleted ? DialogResult.OK : DialogResult.Abort;

                // FromCurrentSynchronizationContext makes this run on the UI thread, so setting
                // DialogResult and calling Close are allowed; StartTask must therefore be called
                // on the UI thread, as OnShown does.
                Close();
            }, Cancellation.Token, TaskContinuationOptions.None, TaskScheduler.FromCurrentSynchronizationContext());

            // The continuation is registered first so it is in place however quickly the task
            // finishes.
            Task.Start();
        }

        #endregion

        #region 界面过程

        #region 设置界面元素的文本及图像

        /// <summary>
        /// 加载界面元素的图片
        /// </summary>
        protected override void LoadImages()
        {
            // Builds a 16x16 icon scaled for the current DPI from the entry assembly icon.
            picIcon.Image = new Icon(IconHelper.EntryAssemblyIcon, DpiEx.GetScaledSize(16, 16)).ToBitmap();

            btnMin.NormalImage = Resources.Images.Images.FormButtonMinimizeNormal;
            btnMin.HoverImage = Resources.Images.Images.FormButtonMinimizeHover;
            btnMin.DownImage = Resources.Images.Images.FormButtonMinimizeDown;

            chkMax.NormalImage = Resources.Images.Images.FormButtonMaximizeNormal;
            chkMax.HoverImage = Resources.Images.Images.FormButtonMaximizeHover;
            chkMax.DownImage = Resources.Images.Images.FormButtonMaximizeDown;
            chkMax.NormalImageChecked = Resources.Images.Images.FormButtonRestoreNormal;
            chkMax.HoverImageChecked = Resources.Images.Images.FormButtonRestoreHover;
            chkMax.DownImageChecked = Resources.Images.Images.FormButtonRestoreDown;

            btnClose.NormalImage = Resources.Images.Images.FormButtonCloseNormal;
            btnClose.HoverImage = Resources.Images.Images.FormButtonCloseHover;
            btnClose.DownImage = Resources.Images.Images.FormButtonCloseDown;
        }

        /// <summary>
        /// 加载界面元素的文本文字
        /// </summary>
        protected override void LoadText()
        {
            btnCancel.Text = Zenvitor.VideoConverter.Resources.Languages.Get("cancel", false);

            //只有在TextLanguageKey不为空时才重新设置窗体标题
            if (!string.IsNullOrWhiteSpace(TextLanguageKey))
                Text = Zenvitor.VideoConverter.Resources.Languages.Get(TextLanguageKey, false);
        }

        #endregion

        /// <summary>
        /// 加载窗口时的过程代码
        /// </summary>
        /// <param name="e"></param>
        protected override void OnLoad(EventArgs e)
        {
            // The height is given as 160 logical pixels and scaled with the horizontal DPI factor.
            Height = DpiEx.GetScaledValue(160, DpiEx.ScaleXY.X);

            Information = Zenvitor.VideoConverter.Resources.Languages.Get("loading", false) + "...";

            if (!NoMouseEvent)
                SetMouseHandler(this);

            base.OnLoad(e);
        }

        /// <summary>
        /// 窗体完全显示后的过程代码
        /// </summary>
        /// <param name="e"></param>
        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);

            if (Task == null)
                throw new ArgumentNullException(nameof(Task));

            //开始执行任务
            StartTask();
        }

        #endregion

        #region 界面事件

        private void picIcon_Click(object sender, EventArgs e)
        {
            var control = sender as Control;
            if (control == null)
                return;

            var point = control.PointToScreen(new Point(control.Left, control.Bottom));
            // Opens the system menu at the icon's lower-left corner; the screen X and Y are packed
            // into one int for the message's lParam.
            NativeMethods.SendMessage(new HandleRef(this, Handle), NativeMethods.WindowMessages.WM_GETSYSMENU, 0, MathExt.MakeInt(point.X, point.Y));
        }

        private void btnMin_Click(object sender, EventArgs e)
        {
            // Walks up to the top-most owner and minimizes it, so the whole window chain minimizes
            // together; with no owner, only this dialog is minimized.
            var form = Owner;
            while (form?.Owner != null)
                form = form.Owner;

            if (form != null)
            {
                form.WindowState = FormWindowState.Minimized;
            }
            else
            {
                WindowState = FormWindowState.Minimized;
            }
        }

        private void chkMax_CheckedChanged(object sender, EventArgs e)
        {
            WindowState = ((ImageCheckBox)sender).Checked ? FormWindowState.Maximized : FormWindowState.Normal;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            // Cancelling first lets the running task see the token, and it also stops the
            // completion continuation from closing the form a second time.
            Cancellation.Cancel();

            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            Cancellation.Cancel();

            DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Close();
        }
        
        #endregion
    }
}
