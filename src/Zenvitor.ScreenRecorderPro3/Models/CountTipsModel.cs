using log4net;

namespace Zenvitor.ScreenRecorderPro3.Models
{
    class CountTipsModel
    {
        static ILog log = LogManager.GetLogger(typeof(CountTipsModel));
        /// <summary>
        /// Initialized once from LastRecord when the class is first used.
        /// </summary>
        public static int TipMark = LastRecord.RecordTipCount;    //计数当前次数；
        public static string[] TipList = new string[] {
            Zenvitor.ScreenRecorderPro3.Localization.Localization.Instance["HotkeyRecStartStop"] + "  " + AppSettings.HotkeyRecStartStop
        };


        /// <summary>
        /// Rebuilds the tip from current settings so a changed hotkey shows up; "None" or empty
        /// yields an empty tip.
        /// </summary>
        static void UpdateTipList()
        {
            if (TipList != null)
            {
                try
                {
                    TipList[0] = (AppSettings.HotkeyRecStartStop == "None" || AppSettings.HotkeyRecStartStop == "") ? "" :
                                Zenvitor.ScreenRecorderPro3.Localization.Localization.Instance["HotkeyRecStartStop"] + "  " + AppSettings.HotkeyRecStartStop;
                }
                catch (System.Exception)
                {
                    log.InfoFormat("Tip Wrong!");
                }
            }
        }

        /// <summary>
        /// Returns "" when there is no tip list, and the empty entry when no hotkey is set.
        /// </summary>
        public static string GetTipText()
        {
            UpdateTipList();
            string strTipsText = "";
            if (TipList != null)
            {
                strTipsText = TipList[0];
            }
            return strTipsText;
        }
    }
}
