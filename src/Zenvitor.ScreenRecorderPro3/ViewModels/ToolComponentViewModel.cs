/*
 * Builds the tool panel's list of ToolComponent entries and runs a tool when one is picked. Every
 * entry carries a charging mode. Before a tool runs, toolLimitJudge checks that mode: for Vip
 * tools it may prompt for trial registration, and for Purchase or Purchased tools it verifies or
 * offers a purchase and saves the outcome in ToolSettings. CheckPurchase downgrades Limited tools
 * whose recorded start is more than limitedTime days old to Purchase, and it promotes Purchase
 * tools recorded as bought to Purchased. The constructor loads ToolSettings before building the
 * list, because CheckPurchase reads its start times and purchase flags.
 */
using Zenvitor.CommUtilities.Native;
using Zenvitor.CommUtilities.Native.Common;
using Zenvitor.CommUtilities.Native.Passport;
using Zenvitor.ScreenRecorderPro3.Globals;
using Zenvitor.ScreenRecorderPro3.Helpers;
using Zenvitor.ScreenRecorderPro3.Models;
using Zenvitor.ScreenRecorderPro3.Localization;
using Zenvitor.ScreenRecorderPro3.Views;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using log4net;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Windows.Threading;

namespace Zenvitor.ScreenRecorderPro3.ViewModels
{
    class ToolComponentViewModel : ViewModelBase
    {
        public UIRecOptions UIRecOptions => UIRecOptions.Instance;

        /// <summary>
        /// This is the trial length in days for Limited tools. CheckPurchase compares elapsed
        /// minutes against 7 × 24 × 60 = 10080.
        /// </summary>
        private int limitedTime = 7;
        private ObservableCollection<ToolComponent> toolComponentList;
        public ObservableCollection<ToolComponent> ToolComponentList
        {
            get { return this.toolComponentList; }
            set
            {
                Set(() => ToolComponentList, ref toolComponentList, value);
            }
        }

        public ICommand OperateCommand { get; private set; }

        private DispatcherTimer timerRender = new DispatcherTimer();

        public ToolComponentViewModel()
        {
           
            ToolSettings.LoadConfig();
            LoadSoure();

            OperateCommand = new RelayCommand<ToolComponent>((param) => 
            {
                OperateCommandImpl(param);
            });
            // Ticks one minute apart rerun CheckPurchase.
            timerRender.Interval = TimeSpan.FromMinutes(1);
            timerRender.Tick += OnTimerRenderTick;
            Localization.Localization.LanguageChanged += OnLanguageChanged;
            // A login change clears purchase flags, so the next use is checked again for the
            // current account.
            Account.PassportLoginedStatusChanged += Account_PassportLoginedStatusChanged;
        }

        public void LoadSoure()
        {
           // Entries appear in list order. When App.IsVelreDex is set, teleprompter and
           // keyboardDisplay become Free with a product ID of 0.
           List<ToolComponent> ResourceList = new List<ToolComponent>() 
            {
                new ToolComponent("screenshot",0,ChargingMode.Free,"Screenshot","ScreenshotTip","toolScreenShot",41),
                new ToolComponent("spotlight",0,ChargingMode.Free,"SpotLight","SpotLightTip","toolSpotLight",38),
                new ToolComponent("doodle",0,ChargingMode.Vip,"Painting","PaintingTip","toolPainting",38),
                new ToolComponent("exclusionWindow",0,ChargingMode.Vip,"DispalySettings","DispalySettingsTip","toolDispalySettings",39),
                new ToolComponent("presetWatermark",0,ChargingMode.Free,"WaterMarkDefault","WaterMarkDefaultTip","toolWaterMarkDefault",38),
                new ToolComponent("teleprompter",App.IsVelreDex ? 0 : 523,(App.IsVelreDex ? ChargingMode.Free : ChargingMode.Purchase),"Teleprompter","TeleprompterTip","toolTeleprompter",35),
                new ToolComponent("keyboardDisplay",App.IsVelreDex ? 0 : 524,(App.IsVelreDex ? ChargingMode.Free : ChargingMode.Purchase),"KeyboardShow","KeyboardDisplayTip","toolKeyboardDisplay",40),
                new ToolComponent("stayTuned",0,ChargingMode.None,"StayTuned","StayTunedTip","toolStayTuned",37),
            };
            if (App.IsVelreDex)
            {
                // Index 7 is stayTuned only while it stays the eighth entry. Inserting or
                // reordering entries above it changes which tool is removed.
                ResourceList.RemoveAt(7);
            }
            ToolComponentList = new ObservableCollection<ToolComponent>();
            foreach (var item in ResourceList)
            {
                this.ToolComponentList.Add(item);
            }
            // This applies the saved purchase records to the freshly built entries.
            CheckPurchase();
        }

        /// <summary>
        /// Returns whether the tool may run. Modes other than Vip, Purchase and Purchased always
        /// pass.
        /// </summary>
        private async Task<bool> toolLimitJudge(ToolComponent tool)
        {
            var result = true;
            switch (tool.ToolModel)
            {
                case ChargingMode.Vip:
                    // A Vip tool passes when the program is registered or when App.IsWPS or
                    // App.IsEvviria is set. Otherwise the trial warning decides, and without a
                    // license registration the result is false whatever TrialRecContinue says.
                    if (!RegisterMgr.IsRegistered && !App.IsWPS && !App.IsEvviria)
                    {
                        RegisterMgr.WarnTrial(false, this, null);
                        result = RegisterMgr.TrialRecContinue;
                        if (!RegisterMgr.IsLicenseRegistered)
                        {
                            result = false;
                        }
                    }
                    break;
                case ChargingMode.Purchase:
                case ChargingMode.Purchased:
                    if (!tool.HasPurchase)
                    {
                        // The cast and service lookup happen before the zero check. An unbought
                        // tool with ProductID 0 skips both the server check and the purchase
                        // window, leaving the result true.
                        var model = ((enumProductID)tool.ProductID);
                        ActiveService activeService = Passport.Instance.GetActiveService(model);
                        if (tool.ProductID != 0)
                        {

                            // The server is checked first. A non-negative return together with
                            // IsActive marks the tool as bought without showing the purchase
                            // window.
                            if (await activeService.GetVipInfoServer(Account.Uid, Account.ApiToken) >= 0 && activeService.IsActive)
                            {
                                tool.HasPurchase = true;
                                tool.ToolModel = ChargingMode.Purchased;
                                result = true;
                            }
                            else
                            {
                                // The main window is masked only while the purchase window is
                                // open, and the mask is lifted before the outcome is read.
                                ViewModelLocator.Instance.Main.Masked = true;
                                tool.ToolModel = ChargingMode.Purchase;
                                var purchased = Passport.Instance.ShowInternalPurchaseExtensionWindow(model, "toolComponentSetup", true);
                                ViewModelLocator.Instance.Main.Masked = false;
                                if (purchased)
                                {
                                    tool.HasPurchase = true;
                                    result = true;
                                    tool.ToolModel = ChargingMode.Purchased;
                                }
                                else
                                {
                                    result = false;
                                }
                            }
                        }
                        
                    }
                    else
                    {
                        tool.ToolModel = ChargingMode.Purchased;
                        result = true;
                    }
                    // The outcome, true or false, is stored for every Purchase or Purchased tool
                    // and saved, so that CheckPurchase can promote the entry later.
                    if (ToolSettings.ToolPurchased.ContainsKey(tool.ToolID))
                    {
                        ToolSettings.ToolPurchased[tool.ToolID] = tool.HasPurchase;
                    }
                    else
                    {
                        ToolSettings.ToolPurchased.Add(tool.ToolID, tool.HasPurchase);
                    }
                    
                    ToolSettings.SavePurchasedInfo();
                    break;
                default: break;
            }
            return result;
        }

        private void OnTimerRenderTick(object sender, EventArgs e)
        {
            CheckPurchase();
        }

        private void CheckPurchase()
        {
            DateTime currentTime = System.DateTime.Now;
            // Example: a Limited tool whose start is 10081 minutes old becomes Purchase. At
            // exactly 10080 minutes it stays Limited, because the test is strictly greater.
            ToolComponentList.ToList().ForEach(o=>{
                if (o.ToolModel == ChargingMode.Limited)
                {
                    string startTime = ToolSettings.GetStartTime(o.ToolID);
                    if (!string.IsNullOrEmpty(startTime))
                    {
                        // This parses the start time that OperateCommandImpl stores in the
                        // yyyy/MM/dd HH:mm format.
                        var d = Convert.ToDateTime(startTime);
                        if ((currentTime - d).TotalMinutes > limitedTime * 24 * 60)
                        {
                            o.ToolModel = ChargingMode.Purchase;
                            // Expiry also turns off AppSettings.OpenShowKeys.
                            AppSettings.OpenShowKeys = false;
                        }
                    }
                }
                // This is not an else branch. A tool that just expired to Purchase is promoted to
                // Purchased in the same pass if ToolPurchased holds true for it.
                if (o.ToolModel == ChargingMode.Purchase)
                {
                    var purchased = ToolSettings.ToolPurchased.ContainsKey(o.ToolID) ? ToolSettings.ToolPurchased[o.ToolID] : false;
                    if (purchased)
                    {
                        o.ToolModel = ChargingMode.Purchased;
                    }
                }
            });
        }

        private void OnLanguageChanged()
        {
            ToolComponentList.ToList().ForEach(o => {
                o.SetLangValue();
            });
        }

        public void OperateTool(string toolID)
        {
            // An unknown toolID yields null, which OperateCommandImpl ignores.
            ToolComponent tool = ToolComponentList.ToList().FirstOrDefault(o => o.ToolID == toolID);
            OperateCommandImpl(tool);
        }

        private void Account_PassportLoginedStatusChanged()
        {
            // Only HasPurchase is cleared and ToolModel is kept, so a Purchased entry is checked
            // with the server again on next use.
            ToolComponentList.ToList().ForEach(o => {
                if (o.ToolModel == ChargingMode.Purchase || o.ToolModel == ChargingMode.Purchased) 
                {
                    o.HasPurchase = false;
                }
            });
        }

        /// <summary>
        /// The code makes three passes over toolID: click reporting, an access pre-check, and then
        /// the action. The charging check and the Limited start-time stamp come between the second
        /// and third passes.
        /// </summary>
        private async void OperateCommandImpl(ToolComponent param)
        {
            if (param == null)
            {
                return;
            }
            string toolID = param.ToolID;
            var isAccessed = false;
            switch (toolID)
            {
                case "screenshot":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "screenshot");
                    break;
                case "spotlight":
                    // Clicks made while spotlight or doodle is already active are not reported.
                    if (UIRecOptions.IsInSpotLight)
                        break;
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "spotlight");
                    break;
                case "doodle":
                    if (UIRecOptions.Editing)
                        break;
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "doodle");
                    break;
                case "exclusionWindow":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "exclusionWindow");
                    break;
                case "presetWatermark":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "presetWatermark");
                    break;
                case "teleprompter":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "teleprompter");
                    break;
                case "keyboardDisplay":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "keyboardDisplay");
                    break;
                case "moreScreenRecord":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "moreScreenRecord");
                    break;
                case "stayTuned":
                    BehaviorStatistics.RealTimeSetDataNew("tools_click", "stayTuned");
                    break;
                default: break;
            }
            switch (toolID)
            {
                case "doodle":
                    // A doodle click while editing is already on skips the charging check. While
                    // the video edit window is open, the click does nothing at all.
                    if (UIRecOptions.Instance.Editing)
                    {
                        isAccessed = true;
                        break;
                    }
                    if (VideoEditWindow.Instance != null && !VideoEditWindow.Instance.IsClosed)
                    {
                        return;
                    }
                    break;
                case "spotlight":
                    // A spotlight click while spotlight is already on skips the charging check.
                    if (UIRecOptions.Instance.IsInSpotLight)
                    {
                        isAccessed = true;
                        break;
                    }
                    break;
                default: break;
            }


            if (!isAccessed)
            {
                if (!await toolLimitJudge(param))
                {
                    return;
                }
            }
            // Each use of a Limited tool stores a fresh start time, which restarts the period that
            // CheckPurchase measures.
            if (param.ToolModel == ChargingMode.Limited)
            {
                var startTimeNow = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm");
                ToolSettings.SetStartTime(param.ToolID,startTimeNow);
            }

            switch (toolID)
            {
                case "screenshot":
                    ScreenshotModel.TakeScreenshot();
                    break;

                case "spotlight":
                    UIRecOptions.SpotlightCommand?.Execute(null);
                    // After the toggle, the main window is minimized only if spotlight is now on.
                    if (UIRecOptions.IsInSpotLight)
                    {
                        ViewModelLocator.Instance.Main.WindowState = WindowState.Minimized;
                    }
                    break;
                case "doodle":
                    ViewModelLocator.Instance.Main.MainRecControl.EditRecCommand.Execute(MainWindow.Instance);
                    // The owner is set and the main window minimized only if the edit command left
                    // editing on.
                    if (UIRecOptions.Instance.Editing)
                    {
                        RecEditBoxWindowViewModelHelper.SetOwner();
                        ViewModelLocator.Instance.Main.WindowState = WindowState.Minimized;
                    }
                    break;
                case "exclusionWindow":
                    ViewModelLocator.Instance.Main.MainRecControl.SetWindowDisplayCommand.Execute(null);
                    break;
                case "presetWatermark":
                    ViewModelLocator.Instance.Main.MainRecControl.WaterMarkCommand.Execute(null);
                    break;
                case "teleprompter":
                    ViewModelLocator.Instance.Main.MainRecControl.TeleprompterCommand.Execute(null);
                    break;
                case "keyboardDisplay":
                    ViewModelLocator.Instance.Main.MainRecControl.KeyboardShowCommand.Execute(null);
                    break;
                case "moreScreenRecord":
                    CommUtilities.Native.Utils.OpenPurcheUrl(Urls.MoreScreenRecordUrl);
                    break;
                case "stayTuned":
                    CommUtilities.Native.Utils.OpenPurcheUrl(Urls.StayTunedUrl);
                    break;
                default: break;
            }
        }
    }
}
