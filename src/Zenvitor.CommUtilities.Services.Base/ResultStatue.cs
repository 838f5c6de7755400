/*
 * Outcome codes ServiceBase writes into a result's ResultStatue for each ending path.
 */
namespace Zenvitor.CommUtilities.Services.Base
{
    public enum ResultStatue
    {
        Success = 0,
        Failed = 1,
        ParamError = 2,
        TaskFiled = 3,
        InternetError = 4,
        Exception = 5
    }
}
