namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// Plain envelope of status, message and payload; status is an int, not a ResponseStatus.
    /// </summary>
    public class Response
    {
        /// <summary>
        /// Response status
        /// </summary>
        public int status { get; set; }

        /// <summary>
        /// Response Message
        /// </summary>
        public string message { get; set; }

        /// <summary>
        /// Data to be returned
        /// </summary>
        public object data { get; set; }
    }
}
