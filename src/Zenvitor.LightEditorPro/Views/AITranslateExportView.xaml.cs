/*
 * Labels the translated-audio and original-audio parts of the export window with localized
 * captions, each followed by a language name taken from the view model.
 */
using Zenvitor.LightEditorPro.Localization;
using System.Windows;
using System.Windows.Controls;

namespace Zenvitor.LightEditorPro.Views
{
    /// <summary>
    /// AITranslateExportView.xaml 的交互逻辑
    /// </summary>
    public partial class AITranslateExportView : Window
    {
        private ViewModels.AITranslateExportViewModel vm;
        public AITranslateExportView()
        {
            InitializeComponent();
            Loaded += AITranslateExportView_Loaded;
        }

        private void AITranslateExportView_Loaded(object sender, RoutedEventArgs e)
        {
            // The view model is read only once the window has loaded, so DataContext must be set
            // before the window is shown.
            vm = DataContext as ViewModels.AITranslateExportViewModel;
            partTarget.Text = LangEx.Get("TranslateAudio") + "(" + vm.TargetLangName + ")";
            partSource.Text = LangEx.Get("OriginAudio") + "(" + vm.OriginLangName + ")";
        }
    }
}
