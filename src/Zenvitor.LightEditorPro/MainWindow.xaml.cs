using System;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Interop;
using Zenvitor.LightEditorPro.Localization;
using Zenvitor.LightEditorPro.ViewModels;
using Zenvitor.LightEditorPro.Windows;
using Zenvitor.Utils.WinAPI;

namespace Zenvitor.LightEditorPro
{
    /// <summary>
    /// The editor's main window: the title bar with the tools and the menu, and the current tool
    /// (chosen by FunctionTemplateSelector). It opens at the tool the host asked for, takes
    /// command lines from a second instance (WM_COPYDATA) and tells the host when it closes.
    /// </summary>
    public partial class MainWindow : MaxableWindow
    {
        public static MainWindow Instance { get; private set; }

        private MainWindowViewModel vm;
        private HwndSource hwndSource;

        public MainWindow()
        {
            Instance = this;
            InitializeComponent();
            DataContextChanged += (s, e) => Attach(e.NewValue as MainWindowViewModel);
            Loaded += MainWindow_Loaded;
            Closing += MainWindow_Closing;
        }

        private void Attach(MainWindowViewModel viewModel)
        {
            vm = viewModel;
            if (vm == null) return;
            vm.ActivateWindow = ActiveMain;
            vm.CloseWindow = () => Dispatcher.Invoke(Close);
            vm.CenterWindowToScreen = () =>
            {
                var area = SystemParameters.WorkArea;
                Left = area.Left + (area.Width - ActualWidth) / 2;
                Top = area.Top + (area.Height - ActualHeight) / 2;
            };
        }

        private void MainWindow_Loaded(object sender, RoutedEventArgs e)
        {
            ChangeTheme();
            var handle = new WindowInteropHelper(this).Handle;
            AppSettings.SaveMainWindowHandle(handle);
            hwndSource = HwndSource.FromHwnd(handle);
            hwndSource?.AddHook(WndProc);
            vm?.InitFunction(LightEditorMain.EditorFuncionID);
            LightEditorMain.LightEditorChanged?.Invoke("show");
        }

        /// <summary>Closing by the window itself (Alt+F4, the taskbar) asks like the close button.</summary>
        private void MainWindow_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (vm != null && !App.Exiting && !vm.CloseSure())
                e.Cancel = true;
        }

        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            hwndSource?.RemoveHook(WndProc);
            vm?.CurrentFunction?.SwitchCancel();
            if (Instance == this) Instance = null;
            App.Exiting = false;
            LightEditorMain.LightEditorChanged?.Invoke("close");
        }

        /// <summary>Shows and brings the window to the front; false only restores it.</summary>
        public void ActiveMain(bool activate = true)
        {
            Dispatcher.Invoke(() =>
            {
                if (base.WindowState == System.Windows.WindowState.Minimized)
                    base.WindowState = System.Windows.WindowState.Normal;
                Show();
                if (activate)
                {
                    Activate();
                    Topmost = true;
                    Topmost = false;
                }
            });
        }

        /// <summary>Applies the editor's look: the language's font.</summary>
        public void ChangeTheme()
        {
            FontFamily = MediaFonts.FontFamilyDefault;
        }

        private IntPtr WndProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == Win32.WM_COPYDATA)
            {
                var data = (CopyDataStruct)Marshal.PtrToStructure(lParam, typeof(CopyDataStruct));
                var text = Marshal.PtrToStringUni(data.lpData, data.cbData / 2)?.TrimEnd('\0');
                if (text == "SHOW_MAIN_WINDOW")
                    ActiveMain();
                else if (!string.IsNullOrEmpty(text))
                {
                    ActiveMain();
                    vm?.DealCommandLines(text);
                }
                handled = true;
            }
            return IntPtr.Zero;
        }

        private void TitleBar_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
            {
                WindowState = WindowState == System.Windows.WindowState.Maximized ? System.Windows.WindowState.Normal : System.Windows.WindowState.Maximized;
            }
            else if (e.ButtonState == MouseButtonState.Pressed)
            {
                DragMove();
            }
        }

        /// <summary>The close button: a tool with work in progress asks first.</summary>
        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            if (vm != null && vm.CloseSure())
                vm.CloseCommand.Execute(this);
        }

        private void LanguageItem_Click(object sender, RoutedEventArgs e)
        {
            if ((sender as MenuItem)?.DataContext is LangInfoEx info)
                Localization.Localization.Instance.ChangeLanguage(info);
        }
    }
}
