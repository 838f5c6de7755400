using System.Net;

namespace Zenvitor.CommUtilities.Services.Http
{
    /// <summary>
    /// Status constants usable as case labels on HttpResult.Status.
    /// </summary>
    public static class HttpStatus
    {
        public const HttpStatusCode OK = HttpStatusCode.OK;
    }
}
