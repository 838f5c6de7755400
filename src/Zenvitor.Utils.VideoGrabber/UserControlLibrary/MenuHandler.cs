using CefSharp;

using System.Linq;

using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;

namespace Zenvitor.Utils.VideoGrabber.UserControlLibrary
{
	/// <summary>
	/// Trims the default Chromium context menu to the commands this control keeps.
	/// </summary>
	internal class MenuHandler : IContextMenuHandler
	{
		#region Implementation of IContextMenuHandler

		public void OnBeforeContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model)
		{
			model.Remove(CefMenuCommand.Back);
			model.Remove(CefMenuCommand.Forward);
			model.Remove(CefMenuCommand.Print);
			model.Remove(CefMenuCommand.ViewSource);
			// Strips separators left at the top after the removals above. They are counted first
			// and then taken off the top one by one, so no removal shifts an index still to check.
			Enumerable.Range(0, model.Count)
				.TakeWhile(i => model.GetCommandIdAt(i) == CefMenuCommand.NotFound)
				.ToArray()
				.ForEach(i => model.RemoveAt(0));
			// Strips trailing separators from the end backwards, so removing one never shifts the
			// indices still to be checked.
			Enumerable.Range(0, model.Count)
				.Reverse()
				.TakeWhile(i => model.GetCommandIdAt(i) == CefMenuCommand.NotFound)
				.ForEach(i => model.RemoveAt(i));
		}

		public bool OnContextMenuCommand(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, CefMenuCommand commandId, CefEventFlags eventFlags)
		{
			return false;
		}

		public void OnContextMenuDismissed(IWebBrowser browserControl, IBrowser browser, IFrame frame)
		{
		}

		/// <summary>
		/// Returning false lets the default menu run, so the callback is disposed here without
		/// being used.
		/// </summary>
		public bool RunContextMenu(IWebBrowser browserControl, IBrowser browser, IFrame frame, IContextMenuParams parameters, IMenuModel model, IRunContextMenuCallback callback)
		{
			callback.Dispose();
			return false;
		}

		#endregion
	}
}
