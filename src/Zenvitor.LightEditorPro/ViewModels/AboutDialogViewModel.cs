using Zenvitor.LightEditorPro.Models;
using Zenvitor.LightEditorPro.Properties;

using log4net;

using System;
using System.IO;
using System.Windows.Input;
using Zenvitor.Utils;
using Feedback = Zenvitor.CommUtilities.Native.Feedback;

namespace Zenvitor.LightEditorPro.ViewModels
{
    class AboutDialogViewModel : DialogViewModel
    {
        public string VersionStr
        {
            get
            {
                return App.DisplayVersion;
            }
        }

        public string ProductNameStr
        {
            get
            {
                return App.Name;
            }
        }

        public string CopyrightStr
        {
            get
            {
                return App.Copyright;
            }
        }

        public System.Windows.Input.ICommand FeedbackCommand
        {
            get;
            private set;
        }

        private ILog log = LogManager.GetLogger(typeof(AboutDialogViewModel));

        internal AboutDialogViewModel()
        {
            // The command takes no parameter and has no CanExecute check, so it is always enabled.
            FeedbackCommand = new GalaSoft.MvvmLight.Command.RelayCommand(() => { FeedbackCommandImpl(); });
        }

        private void FeedbackCommandImpl()
        {
            if (App.IsWPS)
            {
                WpsModel.OpenFeedBack();
                return;
            }

            // 发送错误日志
            try
            {

                // The log folder sits under the per-user application data path given by
                // AppSettings.
                string logPath = Path.Combine(AppSettings.UserAppDataPath, "log\\");

                foreach (string filepath in Directory.EnumerateFiles(logPath, "*"))
                {
                    // The folder is searched non-recursively, so files in subfolders are not
                    // attached.
                    Feedback.AddLogFile(filepath, true);
                }
            }
            catch (Exception ex)
            {
                // Only the message is logged and the exception is swallowed, so the submit call
                // below runs in both cases.
                log.ErrorFormat("Error in feedback adding log, {0}.", ex.Message);
            }
            // 提交反馈
            Feedback.SubmitFeedback();
        }
    }
}
