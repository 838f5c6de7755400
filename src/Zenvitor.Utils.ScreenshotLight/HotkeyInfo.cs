/*
 * Holds one hotkey's name, display text, key string and handler delegate, plus a RegisteredOK flag
 * that the constructor always starts as false.
 */
using Zenvitor.Utils.WinAPI;
namespace Zenvitor.Utils.ScreenshotLight
{
	internal class HotkeyInfo
	{
		public HotkeyInfo(string name, string showingText, string key, HotKeyHandler handler)
		{
			Name = name;
			ShowingText = showingText;
			Key = key;
			Handler = handler;
			
			RegisteredOK = false;
		}

		public string Name				{get; set;}
		public string ShowingText		{get; set;}
		public string Key				{get; set;}
		public HotKeyHandler Handler    { get; set; }
		public bool RegisteredOK		{get; set;}
	}
}
