/*
 * Groups a sequence of video-operation view models under a title key. Both properties raise change
 * notifications through Set, so bindings refresh when either one is replaced.
 */
using Zenvitor.LightEditorPro.ViewModels;
using GalaSoft.MvvmLight;
using System.Collections.Generic;

namespace Zenvitor.LightEditorPro.Models.Home
{
    class ToolBoxCategory : ObservableObject
    {
        string titleKey;
        IEnumerable<VideoOperateViewModel> toolBoxs;

        /// <summary>
        /// Passing no items stores an empty array, not null.
        /// </summary>
        public ToolBoxCategory(string titleKey, params VideoOperateViewModel[] items)
        {
            this.TitleKey = titleKey;
            this.ToolBoxs = items;
        }

        public string TitleKey
        {
            get { return titleKey; }
            set { Set(ref titleKey, value); }
        }

        public IEnumerable<VideoOperateViewModel> ToolBoxs
        {
            get { return toolBoxs; }
            set { Set(ref toolBoxs, value); }
        }
    }
}
