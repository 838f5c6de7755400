/*
 * Contract for a result carrying a ResultStatue outcome and message text.
 */
namespace Zenvitor.CommUtilities.Services.Base
{
    public interface IResultArgs
    {
        ResultStatue ResultStatue { get; set; }

        string Message { get; set; }
    }
}
