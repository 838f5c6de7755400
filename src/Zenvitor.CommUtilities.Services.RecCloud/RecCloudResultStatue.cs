/*
 * Result codes 0 to 9. The last two members alias Success and TaskFiled, so each compares equal to
 * its target.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public enum RecCloudResultStatue
    {
        Success = 0,
        Failed = 1,
        ParamError = 2,
        TaskFiled = 3,
        InternetError = 4,
        Timeout = 5,
        Empty = 6,

        注册用户点数不足 = 7,
        文件过大 = 8,
        文件格式不支持 = 9,
        转换成功 = Success,
        转换失败 = TaskFiled,
    }
}
