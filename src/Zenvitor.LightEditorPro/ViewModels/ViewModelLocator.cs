using MvvmDialogs;

namespace Zenvitor.LightEditorPro.ViewModels
{
    /// <summary>
    /// This class contains static references to all the view models in the
    /// application and provides an entry point for the bindings.
    /// </summary>
    class ViewModelLocator
    {
        private static ViewModelLocator _instance;
        /// <summary>
        /// Lazy singleton with double-checked locking; the outer check skips the lock after the
        /// instance exists.
        /// </summary>
        public static ViewModelLocator Instance
        {
            get
            {
                if (_instance == null)
                {
                    lock (mutex)
                    {
                        if (_instance == null)
                        {
                            _instance = new ViewModelLocator();
                        }

                    }
                }
                return _instance;
            }
        }      

        /// <summary>
        /// Static initialisers run in textual order, but mutex is still set before the Instance
        /// getter can first run.
        /// </summary>
        private static object mutex = new object();

        /// <summary>
        /// One dialog service shared by every MainWindowViewModel the locator creates.
        /// </summary>
        public static IDialogService DefaultDialogService { get; } = new DialogService();
        /// <summary>
        /// Initializes a new instance of the ViewModelLocator class.
        /// </summary>
        private ViewModelLocator()
        {
            this.FolderSelectVM = new FolderSelectViewModel();
            this.Main = new MainWindowViewModel(DefaultDialogService);
            this.FormatSetingDialogVM = new FormatSetingDialogViewModel();
        }

        /// <summary>
        /// Replaces Main with a new instance; bindings that already hold the old one keep it.
        /// </summary>
        public void SetMain()
        {
            this.Main = new MainWindowViewModel(DefaultDialogService);
        }

        public MainWindowViewModel Main { get; private set; }


        public FolderSelectViewModel FolderSelectVM { get; private set; }

        public FormatSetingDialogViewModel FormatSetingDialogVM { get; private set; }


        public static void Cleanup()
        {
        }
    }
}
