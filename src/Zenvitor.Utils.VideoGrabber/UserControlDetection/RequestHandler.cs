using CefSharp;

namespace Zenvitor.Utils.VideoGrabber.UserControlDetection
{
    /// <summary>
    /// Hands every resource of the page to one <see cref="ResourceRequestHandler"/>.
    /// </summary>
    internal class RequestHandler : IRequestHandler
    {
        public ResourceRequestHandler ResourceRequestHandler { get; } = new ResourceRequestHandler();

        public IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation)
        {
            return ResourceRequestHandler;
        }
    }
}
