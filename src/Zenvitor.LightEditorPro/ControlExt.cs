/*
 * Extension methods that run a callback on the thread owning a Windows Forms control or a WPF
 * control, either waiting for it or queuing it. All four wrap the call in a catch-all, so errors
 * while marshalling are discarded. In the waiting forms, errors thrown by the callback itself are
 * discarded as well.
 */
using log4net;
using System.Windows.Forms;
using CoreControl = System.Windows.Controls.Control;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// 控件扩展方法
    /// </summary>
    public static class ControlExt
    {
        private static ILog log = LogManager.GetLogger(typeof(ControlExt));

        /// <summary>
        /// 同步回调
        /// </summary>
        /// <param name="ctrl">执行回调的控件</param>
        /// <param name="callback">回调函数</param>
        public static void SafeInvokeCallback(this System.Windows.Forms.Control ctrl, MethodInvoker callback)
        {
            try
            {
                // A disposed control whose InvokeRequired is true falls to the else branch, so the
                // callback then runs directly on the calling thread.
                if (ctrl.InvokeRequired && !ctrl.IsDisposed)
                {
                    ctrl.Invoke(callback);
                }
                else
                {
                    callback();
                }
            }
            catch {//可能界面已经返回NULL
            }
        }

        /// <summary>
        /// 异步回调
        /// </summary>
        /// <param name="ctrl">执行回调的控件</param>
        /// <param name="callback">回调函数</param>
        public static void SafeBeginInvokeCallback(this System.Windows.Forms.Control ctrl, MethodInvoker callback)
        {
            try
            {
                if (ctrl.InvokeRequired)
                {
                    // Queues the callback and returns at once; exceptions the callback throws
                    // later on the UI thread are not caught here.
                    ctrl.BeginInvoke(callback);
                }
                else
                {
                    callback();
                }
            }
            catch {//可能界面已经返回NULL
            }
        }

        /// <summary>
        /// WPF 主线程同步回调
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="callback"></param>
        public static void SafeInvokeCallback(this CoreControl ctrl, System.Action callback)
        {
            try
            {
                // Runs inline when already on the dispatcher thread; otherwise blocks until the
                // dispatcher has executed the callback.
                ctrl.Dispatcher.Invoke(callback);
            }
            catch { }
        }

        /// <summary>
        /// WPF 主线程异步回调
        /// </summary>
        /// <param name="ctrl"></param>
        /// <param name="callback"></param>
        public static void SafeBeginInvokeCallback(this CoreControl ctrl, System.Action callback)
        {
            try
            {
                // Only the queuing is covered by the catch; the callback's own exceptions surface
                // later on the dispatcher.
                ctrl.Dispatcher.BeginInvoke(callback);
            }
            catch { }
        }
    }
}
