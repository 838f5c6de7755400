namespace Zenvitor.CommUtilities.Services.RecCloud
{
    /// <summary>
    /// Outcome codes for cloud task calls; Success is 0, so a default value reads as success.
    /// </summary>
    public enum RecCloudResultStatue
    {
        Success = 0,
        Failed = 1,
        ParamError = 2,
        TaskFiled = 3,
        InternetError = 4,
        Timeout = 5,
        Empty = 6,

    }
}
