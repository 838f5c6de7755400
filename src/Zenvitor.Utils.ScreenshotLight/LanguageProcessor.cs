/*
 * Manages the application's interface language on top of the Lang class. Initilize passes a fixed
 * list of supported language names to Lang.Init, then chooses the current language in this order:
 * the saved AppConfig.AppLanguage setting, then English, then the first loaded entry. Both
 * ChangeLanguage overloads end in the LangInfo version, which saves the choice to AppConfig,
 * switches Lang, updates CurLangInfo and raises LanguageChanged. LoadUILangItems adds one menu
 * item per loaded language, and clicking an item goes through the same ChangeLanguage path.
 */
using System;
using Zenvitor.CommUtilities.Native;
using System.Windows.Forms;
using Zenvitor.Utils.ScreenshotLight.Controls;

namespace Zenvitor.Utils.ScreenshotLight
{
    public static class LanguageProcessor
    {
        //云屏语言变化消息
        internal delegate void LangChangedEventHandler();
        /// <summary>
        /// Starts with an empty handler so that LanguageChanged() can be invoked without a null
        /// check, even when nothing has subscribed.
        /// </summary>
        internal static event LangChangedEventHandler LanguageChanged = () => { };

        /// <summary>
        /// Stays null until a language is chosen, and is still null if Lang loaded no language
        /// infos.
        /// </summary>
        internal static LangInfo CurLangInfo
        {
            get;
            private set;
        }
         
        /// <summary>
        /// Any exception is logged rather than thrown, so startup can continue with CurLangInfo
        /// possibly still null.
        /// </summary>
        internal static void Initilize()
        {
            try
            {
                //本地化
                string[] supportLangs = {
		                                    "Arabic",
											"ChineseSimplified",
                                            "ChineseTraditional",
                                            "Czech",
                                            "Danish",
                                            "Dutch",
                                            "English",
                                            "Finnish",
                                            "French",
                                            "German",
                                            "Greek",
                                            "Hungarian",
                                            "Italian",
                                            "Japanese",
                                            "Norwegian",
                                            "Polish",
                                            "Portuguese",
                                            "PortugueseBrazil",
                                            "Slovenian",
                                            "Spanish",
                                            "Swedish",
                                            "Turkish"
		                                };
                Lang.Init("", supportLangs, "Zenvitor.Utils.ScreenshotLight.Lang");
                // When nothing is loaded, the method returns early and leaves both CurLangInfo and
                // Lang.CurrentLanguageName unchanged.
                if (Lang.LangInfos == null || Lang.LangInfos.Length == 0)
                {
                    Logger.WarnFormat("No lang info loaded.");
                    return;
                }

                // This can return null only when the LangInfos array has no usable entry.
                CurLangInfo = CheckCurrentLanguage();
                if (CurLangInfo != null)
                    Lang.CurrentLanguageName = CurLangInfo.LanguageName;
                else
                    Logger.ErrorFormat("Failed to get lang info, setting is {0}.", AppConfig.AppLanguage);
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Error in initialize language, {0}.", e.Message);
            }
        }

        /// <summary>
        /// Returns early for a null info or an unchanged language name, so LanguageChanged is not
        /// raised a second time for the same selection.
        /// </summary>
        public static void ChangeLanguage(LangInfo info)
        {
            if (info == null
                || (CurLangInfo != null && CurLangInfo.LanguageName == info.LanguageName))
                return;

            try
            {
                // The setting is saved and Lang is switched before the event is raised, so
                // handlers already read the new language; if a handler throws, the new setting
                // stays in place and the error is only logged.
                AppConfig.AppLanguage = info.LanguageName;//记录语言类型
                Lang.CurrentLanguageName = info.LanguageName;
                CurLangInfo = info;

                //触发语言变化事件
                LanguageChanged();
            }
            catch (Exception e)
            {
                Logger.ErrorFormat("Error in changing language, {0}, {1}.", info.LanguageName, e.Message);
            }
        }

        /// <summary>
        /// 按语言名称改变语言
        /// Change language by its language name
        /// </summary>
        /// <param name="langName">要改变的语言名称 Name of target language</param>
        public static void ChangeLanguage(string langName)
        {
            // Matching is an exact, case-sensitive comparison of names, and the first match wins;
            // an empty or unknown name does nothing.
            if (!string.IsNullOrEmpty(langName))
            {
                if (Lang.LangInfos != null && Lang.LangInfos.Length > 0)
                {
                    foreach (var info in Lang.LangInfos)
                    {
                        if (info.LanguageName == langName)//相同
                        {
                            ChangeLanguage(info);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 获取语言标识 Get language key
        /// </summary>
        /// <param name="key">标识 Key</param>
        /// <returns>string 该标识对应的语言描述 String of specified key</returns>
        public static string Get(string key)
        {
            // A null or empty key returns the placeholder "##" and never reaches Lang.Get.
            if (!string.IsNullOrEmpty(key))
                return Lang.Get(key, false, false);
            return "##";
        }

        #region menus for language

        /// <summary>
        /// Each call appends new items and does not clear existing ones. The item whose name equals
        /// AppConfig.AppLanguage is checked, and its image is copied to the parent menu.
        /// </summary>
        internal static void LoadUILangItems(ToolStripMenuItem langMenu)
        {
            if (langMenu == null)
                return;

            langMenu.ImageScaling = ToolStripItemImageScaling.None;
            LangInfo[] langInfos = Lang.LangInfos;
            if (langInfos != null)
            {
                foreach (var info in langInfos)
                {
                    ToolStripMenuItemEx item = new ToolStripMenuItemEx();
                    item.Text = info.DisplayName;
                    item.Tag = info;
                    item.ImageScaling = ToolStripItemImageScaling.SizeToFit;
                    item.Checked = AppConfig.AppLanguage == info.LanguageName;
                    item.Click += OnLangMenuItemClicked;

                    if (item.Checked)
                            langMenu.Image = item.Image;

                    langMenu.DropDownItems.Add(item);
                }
            }
        }

        static void OnLangMenuItemClicked(object sender, EventArgs e)
        {
            ToolStripMenuItem item = sender as ToolStripMenuItem;
            if (item == null)
                return;

            LangInfo info = item.Tag as LangInfo;
            if (info == null)
                return;

            // The setting is also written here because ChangeLanguage returns early when the
            // clicked language is already current.
            AppConfig.AppLanguage = info.LanguageName;
            ChangeLanguage(info);

            ToolStripMenuItem parent = item.OwnerItem as ToolStripMenuItem;
            if (parent != null)
            {
                // Unchecks every sibling, so only the clicked item is left checked.
                foreach (ToolStripMenuItem i in parent.DropDownItems)
                    i.Checked = (i == item);
                parent.Image = item.Image;
            }
        }

        #endregion

        /// <summary>
        /// Example: if the saved setting is a name that was not loaded, the loop finds no match,
        /// English is chosen and AppConfig.AppLanguage is rewritten to "English". Each fallback
        /// choice is written back to the setting in the same way.
        /// </summary>
        static LangInfo CheckCurrentLanguage()
        {
            if (Lang.LangInfos == null || Lang.LangInfos.Length == 0)
                    return null;

            // With an empty setting no entry can match, so the method goes straight to the English
            // or first-entry fallback.
            bool isSettingEmpty = string.IsNullOrEmpty(AppConfig.AppLanguage);//默认语言为空，用系统语言
			LangInfo defInfo = null;

			foreach (LangInfo info in Lang.LangInfos)
			{
				if (info != null)
				{
                    if (!isSettingEmpty && info.LanguageName == AppConfig.AppLanguage)
                        return info;

					if (info.LanguageName == "English")
						defInfo = info;
				}
			}

			if (defInfo != null)
			{
				AppConfig.AppLanguage = defInfo.LanguageName;
				return defInfo;
			}
			
			// Reached only when no English entry exists; this takes the first array entry without
			// checking it for null.
			AppConfig.AppLanguage = Lang.LangInfos[0].LanguageName;
			return Lang.LangInfos[0];
        }
    }
}
