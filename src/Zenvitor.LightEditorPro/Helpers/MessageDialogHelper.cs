/*
 * Static helpers that show modal message, progress and export dialogs and hand back what the user
 * chose. Most of them build a MessageDialogViewModel from a DialogType, a title, a message and
 * optional OK or cancel callbacks. They show it through
 * ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>, with
 * ViewModelLocator.Instance.Main as the owner. They then read DialogResult.Value from that same
 * view model, so the dialog must have set its result by the time the show call returns. Some calls
 * are wrapped in Dialog.Invoke and others call the service directly, while the export helpers use
 * ProgressDialog, SuccessfulDialog and ConvertFailDialog instead of the view model.
 */
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Views;
using RecCloud.CustomControl.BaseDialogs;
using RecCloud.CustomControl.Dialogs;
using Zenvitor.Media.Editing;
using System;

namespace Zenvitor.LightEditorPro.Helpers
{
    internal static class MessageDialogHelper
    {
        /// <summary>
        /// 显示指定类型的MessageDialog
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static bool Show(DialogType pDialogType, string pTitle, string pMessage)
        {
            bool? dialogResult = false;
            // A call with exactly these three arguments binds to this overload and not to the one
            // with an optional pOKFunc, because C# prefers the candidate that needs no default
            // arguments. No callback reaches the view model.
            var dialogVM = new MessageDialogViewModel(pDialogType, pTitle, pMessage);

            var ownerViewModel = ViewModelLocator.Instance.Main;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            
            return dialogVM.DialogResult.Value;
        }
        /// <summary>
        /// 显示指定类型的MessageDialog
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static bool Show(DialogType pDialogType, string pTitle, string pMessage, Func<bool> pOKFunc = null)
        {
            // This overload is reached only when a pOKFunc is actually passed, even as null, and
            // the callback is handed to the view model's constructor.
            var dialogVM = new MessageDialogViewModel(pDialogType, pTitle, pMessage, pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            Dialog.Invoke(() =>
            {
                ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM.DialogResult.Value;
        }
        public static bool Show(DialogType pDialogType, string pTitle, string pMessage,  string okButtonName,Func<bool> pOKFunc = null)
        {
            // Same flow as above, with a custom OK button text passed ahead of the callback.
            var dialogVM = new MessageDialogViewModel(pDialogType, pTitle, pMessage, okButtonName, pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            Dialog.Invoke(() =>
            {
                ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM.DialogResult.Value;
        }

        /// <summary>
        /// 显示Info类型的MessageDialog
        /// </summary>
        /// <param name="pMessage">提示信息</param>
        public static void ShowInfo(string pMessage)
        {
            DialogType dialogType = DialogType.Info;
            // The title is the localized "Tips" string. A one-argument ShowInfo call lands here
            // and not on the overload below, which would need its default title filled in.
            string title = Localization.Localization.Get("Tips");
            // The cast fixes which constructor overload receives the null callback.
            var dialogVM = new MessageDialogViewModel(dialogType, title, pMessage, (Func<bool>)null);
            
            var ownerViewModel = ViewModelLocator.Instance.Main;
            Dialog.Invoke(() =>
            {
                ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
        }
        public static void ShowInfo(string pMessage, string pTitle = "")
        {
            DialogType dialogType = DialogType.Info;
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage, (Func<bool>)null);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            // Unlike the one-argument overload, this shows the dialog directly without
            // Dialog.Invoke, and an omitted pTitle leaves the title empty instead of localized.
            ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
        }

        /// <summary>
        /// 显示Success类型的MessageDialog
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static bool ShowSuccess(string pTitle, Func<bool> pOKFunc = null, string pMessage = "")
        {
            DialogType dialogType = DialogType.Success;
            // Only an exact empty string gets the localized "ClickFileTip" default; a null
            // pMessage is passed through unchanged.
            if (pMessage == "")
            {
                pMessage = Localization.Localization.Get("ClickFileTip"); ;
            }
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage, pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            // Shown directly, not through Dialog.Invoke, and the return is whatever DialogResult
            // the view model holds afterwards.
            ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            return dialogVM.DialogResult.Value;
        }
        /// <summary>
        /// 显示Fail类型的MessageDialog
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static bool ShowFail(string pTitle, string pMessage)
        {
            DialogType dialogType = DialogType.Fail;
            // Built with the three-argument constructor, so no OK callback is attached.
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            Dialog.Invoke(() =>
            {
                ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM.DialogResult.Value;
        }
        /// <summary>
        /// 显示Cancel类型的MessageDialog
        /// </summary>
        public static bool ShowCancel(Func<bool> pOKFunc = null,string pTipName ="")
        {
            DialogType dialogType = DialogType.Cancel;
            string title = "";
            // The title stays empty and the message is fixed to the localized
            // "CancelEditerFileTip" text.
            string msg = Localization.Localization.Get("CancelEditerFileTip");
            var dialogVM = new MessageDialogViewModel(dialogType, title, msg, pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            return dialogVM.DialogResult.Value;
        }
        public static bool ShowCancel(string pTitle, string pMessage,string okButtonName, Func<bool> pOKFunc = null)
        {
            DialogType dialogType = DialogType.Cancel;
            // Caller-given title, message and OK label, shown through Dialog.Invoke.
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage, okButtonName ,pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            bool? dialogResult = false;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            // dialogVM was just constructed and is not null here, so the outcome is
            // DialogResult.Value itself and the ?? false fallback does not come into play.
            return dialogVM?.DialogResult.Value ?? false;
        }
        public static bool ShowCancel(string pTitle, string pMessage, string okButtonName,string cancleName ,Func<bool> pOKFunc = null,Func<bool> pCancelFunc = null)
        {
            DialogType dialogType = DialogType.Cancel;
            // Adds a cancel label and a cancel callback next to the OK ones; both callbacks go to
            // the view model's constructor.
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage, okButtonName, cancleName,pOKFunc,pCancelFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            bool? dialogResult = false;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM?.DialogResult.Value ?? false;
        }
        public static Tuple<bool,bool> ShowCancelWithCheck(string pTitle, string pMessage,string pCheckName, Func<bool> pOKFunc, Func<bool> pCancelFunc,double pDialogWidth = 550,bool pIsChecked = false,string pMessage2 ="")
        {
            DialogType dialogType = DialogType.Cancel;
            // The constructor receives true and pCheckName ahead of both callbacks, and
            // pDialogWidth is passed by name and is 550 unless given.
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, pMessage, true, pCheckName,   pOKFunc, pCancelFunc , pDialogWidth:pDialogWidth);
            // Seeds the check state before showing, so the dialog opens with pIsChecked and any
            // change the user makes is read back afterwards.
            dialogVM.IsChecked = pIsChecked;
            // A second message line is set and made visible only when pMessage2 differs from the
            // empty string, so a null would also pass this test and be assigned.
            if (pMessage2 != "")
            {
                dialogVM.Message2 = pMessage2;
                dialogVM.ShowMessage2 = true;
            }

            var ownerViewModel = ViewModelLocator.Instance.Main;
            bool? dialogResult = false;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            // Item1 is the dialog result and Item2 is IsChecked as the dialog left it; for
            // example, leaving the box ticked gives Item2 true whatever Item1 is.
            return new Tuple<bool, bool>(dialogVM?.DialogResult.Value ?? false,dialogVM.IsChecked);
        }
        /// <summary>
        /// 显示确认提示的MessageDialog
        /// </summary>
        /// <param name="pMessage">提示信息</param>
        public static bool ShowSureTip(MessageDialogViewModel dialogVM,string pMessage, Func<bool> pOKFunc = null)
        {
            DialogType dialogType = DialogType.Cancel;
            string title = Localization.Localization.Get("Tips");
            // The incoming dialogVM is replaced by a new Cancel-type view model with the localized
            // "Tips" title. Because it is not a ref parameter, the caller's variable keeps its own
            // object and sees none of this dialog's state.
            dialogVM = new MessageDialogViewModel(dialogType, title, pMessage, pOKFunc);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            bool? dialogResult = false;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM?.DialogResult.Value ?? false;
        }
        /// <summary>
        /// 显示带两段提示信息的确认MessageDialog
        /// </summary>
        /// <param name="pMessage">提示信息</param>
        public static bool ShowSurRedTip(MessageDialogViewModel dialogVM, string pMessage, string pMessage2, Func<bool> pOKFunc = null)
        {
            DialogType dialogType = DialogType.Cancel;
            string title = Localization.Localization.Get("Tips");
            // As in ShowSureTip, the passed dialogVM is overwritten, and the caller's reference is
            // unaffected.
            dialogVM = new MessageDialogViewModel(dialogType, title, pMessage, pOKFunc);
            // Message and Message2 are assigned and both shown only when pMessage is non-empty;
            // with an empty pMessage, pMessage2 is never set.
            if (!string.IsNullOrEmpty(pMessage))
            {
                dialogVM.Message = pMessage;
                dialogVM.ShowMessage = true;
                dialogVM.Message2 = pMessage2;
                dialogVM.ShowMessage2 = true;
            }
            var ownerViewModel = ViewModelLocator.Instance.Main;
            bool? dialogResult = false;
            Dialog.Invoke(() =>
            {
                dialogResult = ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            });
            return dialogVM?.DialogResult.Value ?? false;
        }

        /// <summary>
        /// 显示处理过程
        /// </summary>
        /// <param name="pOperateProgress">处理进度</param>
        /// <param name="pStartAction">处理开始回调</param>
        /// <param name="pCancelFunc">取消回调</param>
        /// <param name="pTitle">标题</param>
        /// <returns></returns>
        public static bool ShowProcess(OperateProgress pOperateProgress, Action<DialogViewModel> pStartAction, Func<bool> pCancelFunc, string pTitle)
        {
            DialogType dialogType = DialogType.Progress;
            string message = Localization.Localization.Get("Waitting");
            // A Progress-type dialog with the localized "Waitting" message. The same pCancelFunc
            // fills both callback positions after the null, and pOperateProgress and pStartAction
            // go to the view model with them.
            var dialogVM = new MessageDialogViewModel(dialogType, pTitle, message, null, pCancelFunc, pCancelFunc, pOperateProgress, pStartAction);
            var ownerViewModel = ViewModelLocator.Instance.Main;
            ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            return dialogVM.DialogResult.Value;
        }

        /// <summary>
        /// 显示Cancel类型的MessageDialog
        /// </summary>
        public static bool ShowPorgress(Func<bool> pOKFunc = null, string pTipName ="" ,bool pShowClose = false)
        {
            DialogType dialogType = DialogType.Cancel;
            string title = "";
            // Despite its name, this shows the same Cancel-type prompt as ShowCancel(Func<bool>,
            // string), with the fixed "CancelEditerFileTip" text; the only addition is ShowClose.
            string msg = Localization.Localization.Get("CancelEditerFileTip");
            var dialogVM = new MessageDialogViewModel(dialogType, title, msg, pOKFunc);
            // ShowClose is set before the dialog is shown, so the view starts with the chosen
            // value.
            dialogVM.ShowClose = pShowClose;
            var ownerViewModel = ViewModelLocator.Instance.Main;
            ViewModelLocator.DefaultDialogService.ShowDialog<MessageDialog>(ownerViewModel, dialogVM);
            return dialogVM.DialogResult.Value;
        }

        /// <summary>
        /// 显示处理过程
        /// </summary>
        /// <param name="pStartAction">处理开始回调</param>
        /// <param name="pCancelFunc">取消回调</param>
        /// <param name="pTitle">标题</param>
        /// <param name="FileProgress">处理进度</param>
        public static void ShowExportProcess(Action<ProgressDialog> pStartAction, Func<ProgressDialog, bool> pCancelFunc, string pTitle, OperateProgress FileProgress)
        {
            var dialog = new ProgressDialog();
            // Binding the dialog's ProgressProperty to the "Progress" property of FileProgress
            // lets the dialog follow FileProgress without this method pushing values. It is set
            // before pStartAction, so work started there already reports into the dialog.
            dialog.SetBinding(ProgressDialog.ProgressProperty, new System.Windows.Data.Binding("Progress") { Source = FileProgress});
            // pStartAction runs synchronously before the dialog appears, so it should start the
            // work and return; anything long it does inline delays showing the dialog.
            pStartAction(dialog);
            // Set after pStartAction, so any Text the start action assigns is overwritten with
            // pTitle.
            dialog.Text = pTitle;
            // The lambda binds pCancelFunc to this dialog, so ShowDialog gets a parameterless
            // cancel callback.
            dialog.ShowDialog(() => pCancelFunc(dialog), true);
        }

        /// <summary>
        /// 显示导出成功对话框
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static void ShowExportSuccess(string pTitle, Func<bool> pOKFunc = null, string pMessage = "")
        {
            // Same empty-string default to "ClickFileTip" as ShowSuccess; null is not replaced.
            if (pMessage == "")
            {
                pMessage = Localization.Localization.Get("ClickFileTip");
            }
            // Button labels come from LangEx and not from Localization.Localization. Only
            // DialogResult.OK triggers pOKFunc, and its bool return is ignored.
            var result = SuccessfulDialog.ShowDialog(pTitle, pMessage, LangEx.Get("Cancel"), LangEx.Get("CheckFile"));
            if (result == DialogResult.OK)
            {
                pOKFunc?.Invoke();
            }
        }

        /// <summary>
        /// 显示导出失败对话框
        /// </summary>
        /// <param name="pTitle">标题</param>
        /// <param name="pMessage">提示信息</param>
        public static void ShowExportFail(string pTitle, string pMessage)
        {
            // pMessage is shown with an empty second text and the localized OK label; nothing is
            // returned, so callers cannot tell how the dialog closed.
            var result = ConvertFailDialog.ShowDialog(pMessage, "", LangEx.Get("OK"));
        }
    }
}
