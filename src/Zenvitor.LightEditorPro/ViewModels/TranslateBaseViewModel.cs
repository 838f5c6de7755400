/*
 * Base view model for translation screens that supplies overridable hooks for retrying a
 * translation, loading subtitle info, entering a record and starting a new project, whose defaults
 * do nothing or report success. It also detaches the player server and sends a subtitle display
 * type to the server, catching every error.
 */
using Zenvitor.LightEditorPro.Models;
using Zenvitor.Media.Editing.Model;
using MvvmDialogs;
using RecCloud.WebServer;
using RecCloud.WebServer.Exceptions;
using RecCloud.WebServer.Model;
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Resources;
using Newtonsoft.Json;

namespace Zenvitor.LightEditorPro.ViewModels
{
    internal class TranslateBaseViewModel : VideoOperateViewModel
    {
        public TranslateBaseViewModel()
        {

        }


        public AITranslateViewModel AITranslateVM { get; set; }

        public VideoImageItem ImageItem { get; set; }

        /// <summary>
        /// The default returns Success without doing any work.
        /// </summary>
        public virtual async Task<TaskState> RetryTranslate(TranslateRecord record)
        {
            return TaskState.Success;
        }
        //获取字幕列表
        public virtual async Task<bool> LoadVideoTranslateInfo(string taskId)
        {
            return true;
        }

        public virtual void RecordEnter()
        {

        }

        /// <summary>
        /// 新建项目时初始化
        /// </summary>
        public virtual void NewProject()
        {

        }

        public virtual void SetPlayerServerEmpty()
        {
            // Clears the ProgressChanged handler before dropping the reference, so the old server
            // keeps no callback into this view model.
            if (PlayerVM.PlayerServer != null)
            {
                PlayerVM.PlayerServer.ProgressChanged = null;
                PlayerVM.PlayerServer = null;
            }
        }

        public void UpdateSubtitleLangDisplayToServer(string taskid, int sutitleType, string apiToken)
        {
            try
            {
                // A null or empty task id sends nothing.
                if (string.IsNullOrEmpty(taskid)) return;
                // The anonymous object carries the display type under the field name
                // translate_display_type.
                var user = new
                {
                    translate_display_type = sutitleType,
                };
                VideoTranslateServer.UpdateSubtitleLangDisplayToServer(taskid, user, apiToken);
            }
            catch (Exception ex)
            {
                // Only a WebServerException is recorded in statistics and logged; any other
                // exception is swallowed silently.
                if (ex is WebServerException)
                {
                    BehaviorStatistics.RealTimeSetDataNew(ex.Data);
                    log.Error("UpdateSubtitleLangDisplayToServer error", ex);
                }
            }
        }
    }
}
