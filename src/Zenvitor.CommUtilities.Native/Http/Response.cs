namespace Zenvitor.CommUtilities.Native.Http
{
    /// <summary>
    /// The JSON reply of the product services: {"status": 200, "message": "...", "data": {...}}.
    /// </summary>
    public class Response
    {
        public int status { get; set; }

        public string message { get; set; }

        public object data { get; set; }
    }
}
