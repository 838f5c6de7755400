/*
 * Static entry point that hosts the editor window. Init forwards to App.Init and stores the app
 * type and ShowLuka flag. ShowMain records the export folder, file path and start function,
 * prepares the main view model, and merges copies of the library's style dictionaries into the
 * host application's resources. It then shows MainWindow modally and removes those dictionaries
 * once the window closes. CloseMain and ActiveMain forward to the view model's close command or to
 * the loaded window.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using Application = System.Windows.Application;

namespace Zenvitor.LightEditorPro
{
    public class LightEditorMain
    {
        public static Action<string> LightEditorChanged;
        public static string FilePath { get; set; }
        public static EditorFuncionID EditorFuncionID { get; set; } = EditorFuncionID.home;

        /// <summary>
        /// True only when MainWindow.Instance exists and has finished loading.
        /// </summary>
        public static bool IsLoaded => MainWindow.Instance != null && MainWindow.Instance.IsLoaded;
        
        public static void ShowMain(string exportSaveDir, string filePath = "", EditorFuncionID functionID = EditorFuncionID.home)
        {
            BehaviorStatistics.RealTimeSetDataNew("lightEditorOperate", "Show");

            AppSettings.ExportSaveDir = exportSaveDir;
            FilePath = filePath;
            // These static values are stored before the view model and the window are created
            // below.
            EditorFuncionID = functionID;

            ViewModels.ViewModelLocator.Instance.SetMain();
            var viewModel = ViewModels.ViewModelLocator.Instance.Main;
            
            //merge the style resources
            var theme = new ResourceDictionary() { Source = new Uri("pack://application:,,,/Zenvitor.LightEditorPro;component/Resources/GlobalResources.xaml") };
            // Each merged dictionary is loaded again from its Source, added to the application
            // resources and kept in mergedDic, so exactly these instances can be removed after the
            // window closes.
            var mergedDic = new List<ResourceDictionary>();
            foreach (var item in theme.MergedDictionaries)
            {
                var dictionaryCopy = new ResourceDictionary { Source = item.Source };
                mergedDic.Add(dictionaryCopy);
                Application.Current.Resources.MergedDictionaries.Add(dictionaryCopy);
            }

            var window = new MainWindow() { DataContext = viewModel };
            // ShowDialog blocks until the window closes, so the removal loop runs only after the
            // editor is dismissed.
            window.ShowDialog();

            foreach (var item in mergedDic)
            {
                Application.Current.Resources.MergedDictionaries.Remove(item);
            }
        }

        public static void Init(string appType, bool showLuka = true)
        {
            // App.Init runs before ShowLuka and AppType are set.
            App.Init();

            App.ShowLuka = showLuka;

            AppSettings.AppType = appType;
        }

        public static void SetEditType(CommUtilities.Services.RecCloud.EditType editType)
        {
            EditorFuncionID = EditorFuncionIDExt.FromEditType(editType);
        }

        public static void CloseMain()
        {
            // Does nothing when there is no main view model or it has no close command.
            ViewModels.ViewModelLocator.Instance.Main?.CloseCommand?.Execute(null);
        }
        
        public static void ActiveMain()
        {
            if (IsLoaded)
            {
                MainWindow.Instance.ActiveMain();
            }
        }
    }
}
