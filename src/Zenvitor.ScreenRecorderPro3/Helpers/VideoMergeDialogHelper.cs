/*
 * Shows the video merge window modally. The destination path comes from FileNameHelper, based on
 * the first file's name. When that path is null or empty, nothing is shown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.ViewModels;
using Zenvitor.ScreenRecorderPro3.Views;

namespace Zenvitor.ScreenRecorderPro3.Helpers
{
    static class VideoMergeDialogHelper
    {
        public static void Show(INotifyPropertyChanged ownerViewModel, List<RecordAVFile> filelist, String resolution = "")
        {
            var vm = new VideoMergeWindowViewModel(filelist, resolution);

            // filelist must contain at least one file, because element 0 is read without a check.
            string path = FileNameHelper.GetExportFileName("Merge", filelist[0].FileName, true);
            if (string.IsNullOrEmpty(path)) return;

            vm.DstFilePath = path;

            ViewModelLocator.DefaultDialogService.ShowDialog<VideoMergeWindow>(ownerViewModel, vm);
        }
    }
}
