/*
 * Sets the User-Agent of outgoing browser requests and reports each received response, with its
 * headers, to listeners of Producer. OnBeforeResourceLoad looks up a per-authority agent in the
 * static InterUserAgent map, which the static constructor fills once and nothing changes
 * afterwards, and otherwise falls back to CefConfigs.UserAgent. OnResourceResponse skips frames on
 * YouTube hosts, fills in a Referer header and raises Producer with copies of both header sets.
 */
using CefSharp;

using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Forms;

using Zenvitor.Utils.VideoGrabber.Global;
using Zenvitor.Utils.VideoGrabber.Infrastructure.Extension;
using Zenvitor.Utils.VideoGrabber.Utilities;

namespace Zenvitor.Utils.VideoGrabber.UserControlLibrary
{
	internal class ResourceRequestHandler : IResourceRequestHandler
	{
		/// <summary>
		/// Runs once per process, so both keys get the "CommonName" and "Version" values as they
		/// stood then, joined by a space; later changes to them are not seen.
		/// </summary>
		static ResourceRequestHandler()
		{
			InterUserAgent = new Dictionary<string, string>
			{
				["http://client.portal.example"] = $"{CallbackService.AppGet<string>("CommonName")} {CallbackService.AppGet<string>("Version")}",
				["https://client.portal.example"] = $"{CallbackService.AppGet<string>("CommonName")} {CallbackService.AppGet<string>("Version")}",
			};
		}

		/// <summary>
		/// Raised per response with the browser as sender; the payload is (inner tuple of browser
		/// Tag, request headers, response headers, typed as object; URL; request headers; response
		/// headers).
		/// </summary>
		public EventHandler<DataEventArgs<Tuple<object, string, NameValueCollection, NameValueCollection>>> Producer { get; set; }

		public ICookieAccessFilter GetCookieAccessFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
		{
			return null;
		}

		public IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
		{
			return null;
		}

		public IResponseFilter GetResourceResponseFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
		{
			return null;
		}

		public CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback)
		{
			if (!string.IsNullOrWhiteSpace(request.Url))
			{
				string userAgent;
				var handled = false;
				try
				{
					// Only scheme, host and port are compared, and GetLeftPart drops a default
					// port, so any path or query on a mapped https host still matches its key.
					var uri = new Uri(request.Url).ForceCanonical();
					var authority = uri.GetLeftPart(UriPartial.Authority);
					if (InterUserAgent.ContainsKey(authority))
					{
						// The headers are edited on a new collection, and that whole collection is
						// assigned back to the request.
						var requestHeaders = new NameValueCollection(request.Headers)
						{
							["User-Agent"] = InterUserAgent[authority]
						};
						request.Headers = requestHeaders;
						handled = true;
					}
				}
				catch
				{
				}

				// A URL that fails to parse ends in the empty catch with handled still false, so
				// it gets the fallback agent just like an unmapped authority.
				if (!handled)
				{
					userAgent = CefConfigs.UserAgent;
					// A blank configured agent leaves the browser's own User-Agent untouched.
					if (!string.IsNullOrWhiteSpace(userAgent))
					{
						var requestHeaders = new NameValueCollection(request.Headers)
						{
							["User-Agent"] = userAgent.Trim()
						};
						request.Headers = requestHeaders;
					}
				}
			}
			// With a live callback the request is continued through it, the callback is disposed,
			// and ContinueAsync is returned; without one, Continue lets the load go on directly.
			if (callback != null && !callback.IsDisposed)
			{
				using (callback)
				{
					callback.Continue(true);
					return CefReturnValue.ContinueAsync;
				}
			}
			return CefReturnValue.Continue;
		}

		public bool OnProtocolExecution(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
		{
			return false;
		}

		public void OnResourceLoadComplete(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, UrlRequestStatus status, long receivedContentLength)
		{
		}

		public void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl)
		{
		}

		public bool OnResourceResponse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
		{
			try
			{
				// Host matching is by substring, so "m.youtube.com" matches too; a frame URL that
				// fails to parse falls through to reporting.
				if (!string.IsNullOrWhiteSpace(frame.Url))
				{
					var uri = new Uri(frame.Url).ForceCanonical();
					var host = uri.Host;
					if (new[] { "youtube.com", "youtu.be" }.Any(s => host.Contains(s, StringComparison.OrdinalIgnoreCase)))
					{
						return false;
					}
				}
			}
			catch
			{
			}

			try
			{
				// Referer fallback order: the request's referrer, then the frame URL, then the
				// request URL itself; an existing Referer header is never overwritten.
				var referer = request.ReferrerUrl;
				if (string.IsNullOrWhiteSpace(referer))
				{
					referer = frame.Url;
				}
				var url = request.Url;
				if (string.IsNullOrWhiteSpace(referer))
				{
					referer = url;
				}
				var requestHeaders = new NameValueCollection(request.Headers);
				if (!string.IsNullOrWhiteSpace(referer) && string.IsNullOrWhiteSpace(requestHeaders["Referer"]))
				{
					requestHeaders["Referer"] = referer;
				}
				var responseHeaders = new NameValueCollection(response.Headers);
				// Tag holds the page title set by UserControlLibrary's TitleChanged handler; any
				// exception here, the Control cast included, is swallowed.
				var headers = Tuple.Create(((Control)chromiumWebBrowser).Tag as string, requestHeaders, responseHeaders);
				Producer.Raise(chromiumWebBrowser, DataEventArgs.Create(Tuple.Create((object)headers, url, requestHeaders, responseHeaders)));
			}
			catch
			{
			}
			// False lets every response proceed unchanged.
			return false;
		}

		public void Dispose()
		{
		}

		#region Fields

		private static readonly IDictionary<string, string> InterUserAgent;

		#endregion
	}
}
