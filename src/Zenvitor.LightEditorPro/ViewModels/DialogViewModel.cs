/*
 * Base class for modal dialog view models: it wires OK, Cancel, Minimize, Close and
 * SetBoundedWindow commands to overridable hooks and exposes DialogResult for
 * IModalDialogViewModel. The view hands its window in through SetBoundedWindowCommand. OK and
 * Close then close that window on the UI dispatcher. If no window was bound, they close a Window
 * passed as the command parameter instead. Subclasses veto OK, Cancel or Close by returning false
 * from OnOK, OnCancel or OnClose, which leaves DialogResult and the window untouched.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Windows;
using GalaSoft.MvvmLight;
using MvvmDialogs;
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

using Zenvitor.LightEditorPro.Helpers;

namespace Zenvitor.LightEditorPro.ViewModels
{
    using GalaSoft.MvvmLight.Command;

    using WindowState = System.Windows.WindowState;

    abstract class DialogViewModel : ViewModelBase, IModalDialogViewModel, IDialogOwner
    {
        #region command

        public ICommand OKCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand MinCommand { get; private set; }
        public ICommand CloseCommand { get; private set; }
        // 传递将要被关闭的窗口
        public ICommand SetBoundedWindowCommand { get; private set; }

        #endregion

        /// <summary>
        /// 窗口资源
        /// </summary>
        protected Window BoundedWindow { get; private set; }

        /// <summary>
        /// Null until an OK, Cancel or Close command succeeds; OK sets it to true, and Cancel and
        /// Close set it to false.
        /// </summary>
        private bool? _dialogResult;

        public bool? DialogResult
        {
            get { return _dialogResult; }
            // MvvmLight's Set raises PropertyChanged only when the value actually changes.
            protected set { Set("DialogResult", ref _dialogResult, value); }
        }

        /// <summary>
        /// Loaded once per process and shared by every dialog; a subclass shows a different logo by
        /// overriding Logo.
        /// </summary>
        private static readonly ImageSource _defaultLogo =
            ImageResFileHelper.GetSvgImage("LightEditorPro");

        public virtual ImageSource Logo { get { return _defaultLogo; } }

        /// <summary>
        /// Plain auto-property with no change notification, so the view sees changes only when it
        /// reads the value again.
        /// </summary>
        public bool Masked { get; set; }

        public DialogViewModel()
        {
            #region 类初始化

            // OK and Close pass their command parameter on and store it in param; Cancel and
            // Minimize ignore theirs.
            OKCommand = new RelayCommand<Object>(o => OKCommandIImp(o));
            CancelCommand = new RelayCommand(() => CancelCommadImp());
            MinCommand = new RelayCommand<Object>(o => MinCommandImp(o));
            CloseCommand = new RelayCommand<Object>(o => CloseCommandImp(o));
            SetBoundedWindowCommand = new RelayCommand<Object>(o => SetBoundedWindowCommandImpl(o));

            #endregion
        }

        /// <summary>
        /// Empty hook for subclasses.
        /// </summary>
        public virtual void Clear()
        {

        }

        private bool showClose = true;
        public bool ShowClose
        {
            get { return this.showClose; }
            // Unlike ShowMin and ShowTitle, this setter is public, so code outside the subclass
            // can hide the close button.
            set { this.Set("ShowClose", ref this.showClose, value); }
        }
        private bool showMin = false;
        public bool ShowMin
        {
            get { return this.showMin; }
            protected set { this.Set("ShowMin", ref this.showMin, value); }
        }

        private bool showTitle = true;
        public bool ShowTitle
        {
            get { return this.showTitle; }
            protected set { this.Set("ShowTitle", ref this.showTitle, value); }
        }

        /// <summary>
        /// 命令传入的参数，关闭后取出
        /// </summary>
        public virtual object param
        {
            get;
            set;
        }

        /// <summary>
        /// 关闭绑定的窗口
        /// </summary>
        protected void CloseBoundedWindow()
        {
            if (BoundedWindow != null)
            {
                // Invoke runs Close synchronously on the window's own thread. Clearing the
                // reference afterwards makes a second call do nothing.
                this.BoundedWindow.Dispatcher.Invoke(() =>
                {
                    this.BoundedWindow.Close();
                });

                BoundedWindow = null;
            }
        }

        #region method

        /// <summary>
        /// Returning false keeps the dialog open and DialogResult unchanged; the same holds for
        /// OnClose and OnCancel.
        /// </summary>
        protected virtual bool OnOK()
        {
            return true;
        }

        protected virtual bool OnClose()
        {
            return true;
        }

        /// <summary>
        /// Runs only on the Close path, after the window is closed; OK and Cancel never call it.
        /// </summary>
        protected virtual void OnAfterClose()
        {

        }

        protected virtual bool OnCancel()
        {
            return true;
        }

        protected virtual void OnMin()
        {
            // Without a bound window, the Minimize command has no effect.
            if (BoundedWindow != null)
                BoundedWindow.WindowState = WindowState.Minimized;
        }

        #endregion

        #region implementation

        /// <summary>
        /// param is stored before OnOK runs, so an override can read the command parameter. A bound
        /// window takes priority over a Window parameter; the parameter is closed only when nothing
        /// was bound.
        /// </summary>
        private void OKCommandIImp(object parameter)
        {
            param = parameter;
            if (OnOK())
            {
                DialogResult = true;
                if (BoundedWindow != null)
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        BoundedWindow.Close();
                    }));
                    BoundedWindow = null;
                }
                else if (param is Window)
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        (param as Window).Close();
                    }));
                }
            }
        }

        /// <summary>
        /// Cancel closes no window here; it only sets DialogResult to false once OnCancel agrees.
        /// </summary>
        private void CancelCommadImp()
        {
            if (OnCancel())
                DialogResult = false;
        }

        private void MinCommandImp(object parameter)
        {
            OnMin();
        }

        /// <summary>
        /// Mirrors OK, but sets DialogResult to false and calls OnAfterClose once the window is
        /// closed.
        /// </summary>
        private void CloseCommandImp(object parameter)
        {
            param = parameter;
            if (OnClose())
            {
                DialogResult = false;
                // 子对话框关闭
                if (BoundedWindow != null)
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        BoundedWindow.Close();
                    }));
                    BoundedWindow = null;
                }
                else if (param is Window)
                {
                    Application.Current.Dispatcher.Invoke(new Action(() =>
                    {
                        (param as Window).Close();
                    }));

                }
                OnAfterClose();
            }
        }

        private void SetBoundedWindowCommandImpl(object parameter)
        {
            // A parameter that is not a Window sets BoundedWindow to null, so OK and Close fall
            // back to the command parameter.
            BoundedWindow = parameter as Window;
        }

        #endregion
    }
}
