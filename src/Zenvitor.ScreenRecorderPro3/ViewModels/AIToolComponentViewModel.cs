/*
 * Shows a fixed set of six AI tool entries in an observable list and opens the matching web page
 * when one is chosen. LoadSoure builds the entries in the constructor, and OperateCommand then
 * receives the clicked entry. OperateCommandImpl picks the page by the entry's ToolID and records
 * a "tools_click" statistic before opening it. A static language-change event makes every entry
 * refresh its localized text in place.
 */
using Zenvitor.ScreenRecorderPro3.Models;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    internal class AIToolComponentViewModel : ViewModelBase
    {
        /// <summary>
        /// Exposes the shared UIRecOptions singleton, so bindings and OperateCommandImpl read the
        /// same recording state as the rest of the app.
        /// </summary>
        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        private ObservableCollection<ToolComponent> toolComponentList;
        public ObservableCollection<ToolComponent> ToolComponentList
        {
            get { return toolComponentList; }
            set
            {
                Set("ToolComponentList", ref toolComponentList, value);
            }
        }

        public ICommand OperateCommand { get; private set; }

        public AIToolComponentViewModel()
        {
            // Runs before the command and event are wired, so ToolComponentList is already filled
            // when the view first binds.
            LoadSoure();

            // The command parameter is the ToolComponent bound to the clicked item.
            OperateCommand = new RelayCommand<ToolComponent>((param) => OperateCommandImpl(param));
            // Each later language change runs OnLanguageChanged on this instance.
            Localization.Localization.LanguageChanged += OnLanguageChanged;
        }

        public void LoadSoure()
        {
            var list = new List<ToolComponent>();

            // The first argument becomes the ToolID that OperateCommandImpl switches on. An entry
            // whose ID has no case there falls to default and does nothing when clicked.
            list.Add(new ToolComponent("aichatvideo", 0, ChargingMode.None, "AiChatVideo","AiChatVideoTip", "aichatvideo", 40));
            list.Add(new ToolComponent("aisubtitles", 0, ChargingMode.None, "Aisubtitles","AisubtitlesTip", "aisubtitles", 38));
            list.Add(new ToolComponent("aichatgpt", 0, ChargingMode.None, "AiChatGPT","AiChatGPTTip", "aichatgpt", 42));
            list.Add(new ToolComponent("aichatdoc", 0, ChargingMode.None, "AiChatDoc","AiChatDocTip", "aichatdoc", 40));
            list.Add(new ToolComponent("aipicmanage", 0, ChargingMode.None, "AiPicManage","AiPicManageTip", "aipicmanage", 47));
            list.Add(new ToolComponent("aigitmind", 0, ChargingMode.None, "AiGitmind", "AiGitmindTip", "aigitmind", 42));
            // Assigning through the setter raises a change notification, so the view re-binds to
            // the new collection. Calling LoadSoure again replaces the list rather than appending
            // to it.
            ToolComponentList = new ObservableCollection<ToolComponent>();
            foreach (var item in list)
            {
                ToolComponentList.Add(item);
            }

        }

        private void OnLanguageChanged()
        {
            // ToList is needed because ObservableCollection has no ForEach. The entries are
            // updated in place, so no items are added or removed.
            ToolComponentList.ToList().ForEach(o => o.SetLangValue());
        }


        private void OperateCommandImpl(ToolComponent param)
        {
            if (param == null && !UIRecOptions.IsRecording)
            {
                return;
            }
            string toolID = param.ToolID;
            // Each case records the same ID under "tools_click" and then opens the Urls entry for
            // that tool. An unknown ID reaches default and nothing happens.
            switch (toolID)
            {
                case "aichatvideo":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aichatvideo");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AiChatVideoUrl);
                        break;
                    }
                case "aisubtitles":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aisubtitles");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AisubtitlesUrl);
                        break;
                    }
                case "aichatgpt":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aichatgpt");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AiChatGPTUrl);
                        break;
                    }
                case "aichatdoc":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aichatdoc");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AiChatDocUrl);
                        break;
                    }
                case "aipicmanage":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aipicmanage");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AiPicManageUrl);
                        break;
                    }
                case "aigitmind":
                    {
                        BehaviorStatistics.RealTimeSetDataNew("tools_click", "aigitmind");
                        Zenvitor.CommUtilities.Native.Utils.OpenFile(Urls.AiGitmindUrl);
                        break;
                    }
                default:
                    break;
            }
        }
    }
}
