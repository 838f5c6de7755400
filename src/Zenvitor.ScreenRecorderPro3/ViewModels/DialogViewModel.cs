/*
 * Abstract base for this program's modal dialog view models. It builds the OK, Cancel, minimize,
 * close and bind-window commands in its constructor and sends each one to a virtual hook that
 * subclasses override. A dialog ends in one of two ways: DialogResult is set for the dialog
 * service, or a window passed in through SetBoundedWindowCommand is closed directly. It also holds
 * the shared chrome flags and the logo the view binds to.
 */
using Zenvitor.ScreenRecorderPro3.Helpers;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using MvvmDialogs;
using Zenvitor.LightEditorPro.Windows;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal abstract class DialogViewModel : ViewModelBase, IModalDialogViewModel, IDialogOwner
    {
        #region 属性
        /// <summary>
        /// Null until a command ends the dialog; true comes from OK and false from cancel or close.
        /// </summary>
        private bool? _dialogResult;
        private static readonly ImageSource _defaultLogo = ImageResFileHelper.GetSvgImage("screenRecorderPro3");
        public ICommand OKCommand { get; private set; }                                              // 点击OK的Command
        public ICommand CancelCommand { get; private set; }                                          // 点击Cancel的Command
        public ICommand MinCommand { get; private set; }                                             // 点击最小化的Command
        public ICommand CloseCommand { get; private set; }                                           // 点击关闭按钮的Command
        public ICommand SetBoundedWindowCommand { get; private set; }                                // 设置带绑定的默认窗口
        /// <summary>
        /// Set only by SetBoundedWindowCommand; a parameter that is not a Window leaves it null.
        /// </summary>
        protected Window BoundedWindow { get; private set; }                                         // 所显示的带绑定的窗口
        public bool? DialogResult
        {
            get
            {
                return _dialogResult;
            }
            protected set
            {
                Set(ref _dialogResult, value);
            }
        }                                            // 窗口关闭的类型值
        public virtual ImageSource Logo
        {
            get
            {
                return _defaultLogo;
            }
        }                                                    // Logo
        public bool Masked { get; set; }                                                             // 窗口是否绑定主窗口

        private bool showClose = true;
        public bool ShowClose
        {
            get
            {
                return showClose;
            }
            protected set
            {
                Set(ref showClose, value);
            }
        }

        private bool showMin = false;
        public bool ShowMin
        {
            get
            {
                return showMin;
            }
            protected set
            {
                Set(ref showMin, value);
            }
        }

        private bool showTitle = true;
        public bool ShowTitle
        {
            get
            {
                return showTitle;
            }
            protected set
            {
                Set(ref showTitle, value);
            }
        }

        /// <summary>
        /// Holds the last parameter passed to CloseCommand, so OnClose overrides can read it.
        /// </summary>
        public virtual object param { get; set; }
        #endregion

        #region 构造函数
        public DialogViewModel()
        {
            OKCommand = new RelayCommand(() =>
            {
                OKCommandIImp();
            });

            CancelCommand = new RelayCommand<object>(o =>
            {
                CancelCommadImp(o);
            });

            MinCommand = new RelayCommand<object>(o =>
            {
                MinCommandImp(o);
            });

            CloseCommand = new RelayCommand<object>(o =>
            {
                CloseCommandImp(o);
            });

            SetBoundedWindowCommand = new RelayCommand<object>(o =>
            {
                SetBoundedWindowCommandImpl(o);
            });
        }
        #endregion

        #region 事件响应

        /// <summary>
        /// Empty hook; subclasses override it to detach from long-lived events and free resources.
        /// </summary>
        public virtual void Clear()
        {
        }

        protected void CloseBoundedWindow()
        {
            if (BoundedWindow != null)
            {
                // Closes through the window's own dispatcher, since the caller may not be on the
                // UI thread; Invoke waits for the close to finish before the reference is dropped.
                BoundedWindow.Dispatcher.Invoke(() =>
                {
                    BoundedWindow.Close();
                });
                // Clearing the reference makes a second call do nothing.
                BoundedWindow = null;
            }
        }

        /// <summary>
        /// Returning false keeps the dialog open, because DialogResult is then not set.
        /// </summary>
        protected virtual bool OnOK()
        {
            return true;
        }

        /// <summary>
        /// Returning false cancels the close entirely, and OnAfterClose is skipped as well.
        /// </summary>
        protected virtual bool OnClose()
        {
            return true;
        }

        protected virtual void OnAfterClose()
        {
        }

        /// <summary>
        /// An override that does not call the base must set DialogResult itself, or the dialog
        /// stays open.
        /// </summary>
        protected virtual void OnCancel(object param = null)
        {
            DialogResult = false;
        }

        protected virtual void OnMin()
        {
            // Does nothing unless a window was bound, since only then is there a window reference
            // to minimize.
            if (BoundedWindow != null)
            {
                BoundedWindow.WindowState = WindowState.Minimized;
            }
        }

        private void OKCommandIImp()
        {
            if (OnOK())
            {
                DialogResult = true;
            }
        }

        private void CancelCommadImp(object param = null)
        {
            OnCancel(param);
        }

        private void MinCommandImp(object parameter)
        {
            OnMin();
        }

        /// <summary>
        /// The parameter is stored before OnClose runs, so the hook can see it. A bound window is
        /// closed directly; only without one does DialogResult become false. OnAfterClose runs in
        /// both branches.
        /// </summary>
        private void CloseCommandImp(object parameter)
        {
            this.param = parameter;
            if (OnClose())
            {
                if (BoundedWindow != null)
                {
                    // Uses the application's dispatcher here, while CloseBoundedWindow uses the
                    // window's own.
                    Application.Current.Dispatcher.Invoke(() =>
                    {
                        BoundedWindow.Close();
                    });
                    BoundedWindow = null;
                }
                else
                {
                    DialogResult = false;
                }
                OnAfterClose();
            }
        }

        private void SetBoundedWindowCommandImpl(object parameter)
        {
            // Example: passing the hosting Window from the view stores it; passing null or any
            // other object clears it.
            BoundedWindow = parameter as Window;
        }
        #endregion
    }
}
