/*
 * Hosts a Chromium browser that shows the library page in the current UI language. The constructor
 * reloads the page when the language changes, but only once the browser exists and is initialised.
 * OnCreateControl builds the browser with its handlers, links request and download reporting to
 * DetectedHttpService.Producer, exposes a script object and subscribes to browser events. Every Rx
 * subscription uses the token of _cancelSubscribe, which Dispose cancels.
 */
using CefSharp;
using CefSharp.WinForms;

using Zenvitor.CommUtilities.Native;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Utilities;

using System;
using System.ComponentModel;
using System.Linq;
using System.Reactive;
using System.Reactive.Linq;
using System.Threading;
using System.Windows.Forms;

namespace Zenvitor.Utils.VideoGrabber.UserControlLibrary
{
	public class UserControlLibrary : UserControl
	{
		#region Defines

		private const string DefaultUrl = "https://client.portal.example/library";

		#endregion

		#region Constructors and Destructors

		public UserControlLibrary()
		{
			// Created before any subscription, since the constructor and OnCreateControl both pass
			// its token.
			_cancelSubscribe = new CancellationTokenSource();
			InitializeComponent();
			ResizeRedraw = true;
			// Language changes that arrive before the browser is initialised are dropped; the
			// first page already uses the language current at creation. Accepted changes become a
			// URL and are loaded through ControlSchedulerEx on this control.
			Observable
				.Select(
					Observable
						.Select(
							Observable
								.Where(
									Observable
										.FromEventPattern(
											h => CallbackService.LanguageChanged += h,
											h => CallbackService.LanguageChanged -= h),
									pattern =>
									_browser != null
									&& _browser.IsBrowserInitialized),
							pattern =>
							Lang.GetLangCode(CallbackService.CurrentLanguageName())),
					GetDefaultUrl)
				.ObserveOn(new ControlSchedulerEx(this))
				.Subscribe(
					url => _browser.Load(url),
					_cancelSubscribe.Token);
		}

		#endregion

		#region Properties

		protected override bool ShowFocusCues
		{
			get
			{
				return false;
			}
		}

		#endregion

		#region Methods

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Cancelling first detaches every event subscription before the browser is
				// disposed.
				_cancelSubscribe.Cancel();
				if (_browser != null)
				{
					_browser.Dispose();
				}
				if (components != null)
				{
					components.Dispose();
				}
			}

			base.Dispose(disposing);
		}

		protected override void OnCreateControl()
		{
			// In the designer no browser is made, so _browser stays null and the language filter
			// passes nothing.
			if (!DesignMode)
			{
				var langCode = Lang.GetLangCode(CallbackService.CurrentLanguageName());
				var requestHandler = new RequestHandler();
				// Request and download handlers both feed the same DetectedHttpService.Producer.
				requestHandler.ResourceRequestHandler.Producer +=
					DetectedHttpService.Producer;
				_browser = new ChromiumWebBrowser(GetDefaultUrl(langCode))
				{
					AllowDrop = false,
					DragHandler = new DragHandler(),
					KeyboardHandler = new KeyboardHandler(),
					MenuHandler = new MenuHandler(),
					LifeSpanHandler = new LifeSpanHandler(),
					RequestHandler = requestHandler,
					DownloadHandler = new DownloadHandler
					{
						Producer = DetectedHttpService.Producer,
					},
				};
				// Legacy binding makes "CSharpObject" visible to page scripts without an explicit
				// bind call from the page.
				CefSharpSettings.WcfEnabled = true;
				_browser.JavascriptObjectRepository.Settings.LegacyBindingEnabled = true;
				_browser.JavascriptObjectRepository.Register(
					"CSharpObject",
					new SyncJsObject(_browser, "library"),
					false,
					BindingOptions.DefaultBinder);
				Observable
					.FromEventPattern<AddressChangedEventArgs>(
						handler => _browser.AddressChanged += handler,
						handler => _browser.AddressChanged -= handler)
					.ObserveOn(new ControlSchedulerEx(this))
					.Subscribe(
						BrowserOnAddressChanged,
						_cancelSubscribe.Token);
				// Unlike the address and loading-state events, title changes and frame load ends
				// are handled on the thread that raises them, without ControlSchedulerEx.
				Observable
					.FromEventPattern<TitleChangedEventArgs>(
						handler => _browser.TitleChanged += handler,
						handler => _browser.TitleChanged -= handler)
					.Subscribe(
						BrowserOnTitleChanged,
						_cancelSubscribe.Token);
				Observable
					.FromEventPattern<LoadingStateChangedEventArgs>(
						handler => _browser.LoadingStateChanged += handler,
						handler => _browser.LoadingStateChanged -= handler)
					.ObserveOn(new ControlSchedulerEx(this))
					.Subscribe(
						BrowserOnLoadingStateChanged,
						_cancelSubscribe.Token);
				Observable
					.FromEventPattern<FrameLoadEndEventArgs>(
						handler => _browser.FrameLoadEnd += handler,
						handler => _browser.FrameLoadEnd -= handler)
					.Subscribe(
						BrowserOnFrameLoadEnd,
						_cancelSubscribe.Token);
				Controls.Add(_browser);
				var htmlString = string.Empty;
				if (!string.IsNullOrWhiteSpace(htmlString))
				{
					_browser.LoadHtml(
						htmlString,
						DefaultUrl);
				}
			}
			base.OnCreateControl();
		}

		private static string GetDefaultUrl(string langCode)
		{
			// "hk" in any case becomes "zh": "hk" yields "?lang=zh" and "en" yields "?lang=en".
			return $"{DefaultUrl}?lang={(string.Equals(langCode, "hk", StringComparison.OrdinalIgnoreCase) ? "zh" : langCode)}";
		}

		private void UserControlLibrary_Resize(object sender, EventArgs e)
		{
			// Odd sizes get one pixel of right or bottom padding, e.g. 801x600 gives
			// Padding(0,0,1,0), which leaves an 800x600 inner area.
			Padding = new Padding(0, 0, Width % 2, Height % 2);
		}

		private void BrowserOnAddressChanged(EventPattern<AddressChangedEventArgs> pattern)
		{
		}

		private void BrowserOnTitleChanged(EventPattern<TitleChangedEventArgs> pattern)
		{
			var control = pattern.Sender as Control;
			if (control != null)
			{
				// The title kept in Tag is what ResourceRequestHandler sends with each reported
				// response.
				control.Tag = pattern.EventArgs.Title;
			}
		}

		private void BrowserOnLoadingStateChanged(EventPattern<LoadingStateChangedEventArgs> pattern)
		{
		}

		private void BrowserOnFrameLoadEnd(EventPattern<FrameLoadEndEventArgs> pattern)
		{
			try
			{
				// Each frame whose host contains a YouTube name gets ScriptYoutube run in it after
				// loading; URLs that fail to parse are ignored.
				var uri = new Uri(pattern.EventArgs.Url).ForceCanonical();
				var host = uri.Host;
				if (new[] { "youtube.com", "youtu.be" }.Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
				{
					pattern.EventArgs.Frame.ExecuteJavaScriptAsync(InjectScriptService.ScriptYoutube, "about:blank", 1);
				}
			}
			catch
			{
			}
		}

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.SuspendLayout();
			this.AutoScaleDimensions = new System.Drawing.SizeF(192F, 192F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
			this.BackColor = System.Drawing.Color.White;
			this.DoubleBuffered = true;
			this.Margin = new System.Windows.Forms.Padding(0);
			this.Name = "UserControlLibrary";
			this.Size = new System.Drawing.Size(800, 600);
			this.Resize += new System.EventHandler(this.UserControlLibrary_Resize);
			this.ResumeLayout(false);
		}

		#endregion

		#endregion

		#region Fields

		private readonly CancellationTokenSource _cancelSubscribe;

		/// <summary>
		/// Null until OnCreateControl runs outside design mode; Dispose checks for this.
		/// </summary>
		private ChromiumWebBrowser _browser;

		private IContainer components;

		#endregion
	}
}
