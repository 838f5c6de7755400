/*
 * Holds one shared set of the application's main view models, all created together on first access
 * to Instance. Instance uses double-checked locking on a static lock object, so concurrent first
 * calls still build a single locator. The private constructor then creates each view model once
 * and gives the main window view model the shared default dialog service.
 */
using MvvmDialogs;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ViewModelLocator
    {
        private static ViewModelLocator _instance;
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

        private static object mutex = new object();
        /// <summary>
        /// Created once and shared. The constructor passes it to MainWindowViewModel.
        /// </summary>
        public static IDialogService DefaultDialogService { get; } = new DialogService();

        public MainWindowViewModel Main { get; private set; }
        public FloatDialogViewModel Float { get; private set; }
        public RecEditBoxWindowViewModel RecEdit { get; private set; }
        public CameraPreviewDialogViewModel CameraPreview { get; private set; }
        public SelectRegionFloatDialogViewModel RegionFloat { get; private set; }
        public RecRegionSelectViewModel RegionSelect { get; private set; }

        private ViewModelLocator()
        {
            Main = new MainWindowViewModel(DefaultDialogService);
            Float = new FloatDialogViewModel();
            RecEdit = new RecEditBoxWindowViewModel();
            CameraPreview = new CameraPreviewDialogViewModel();
            RegionFloat = new SelectRegionFloatDialogViewModel();
            RegionSelect = new RecRegionSelectViewModel();
        }

        public static void Cleanup()
        {
        }
    }
}
