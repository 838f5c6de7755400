/*
 * Upload outcome codes: Success and Repeat are 0 and 1, failures are negative, and most later
 * members are aliases sharing a value with an earlier one. Because values are shared, ToString on
 * an aliased value may return any of its names, and a switch cannot list two names with the same
 * value.
 */
namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public enum ResultStatue
    {
        Success = 0,
        Repeat = 1,
        UploadFaild = -10,
        Inadequate = -11,
        /// <summary>
        /// 转写路数达到上限
        /// </summary>
        QuantityLimited = -116,
        /// <summary>
        /// 超出存储容量上限
        /// </summary>
        StorageLimited = -117,
        NetworkError = -12,
        InvalidToken = -13,
        Faild = -14,
        NeedLogin = -15,
        FileTooLarge = -16,
        ExtensionLimited = -17,
        MutiUploadFaild = -18,
        MutiUploadAddFaild = -181,

        // The names the recorder's upload views use for the same outcomes.
        NoError = Success,
        /// <summary>
        /// Each alias equals its target, so a check against Repeat also matches these names.
        /// </summary>
        Success_FileAlreadyExist = Repeat,
        RecCloudRepeatFile = Repeat,
        NetworkFailure = NetworkError,
        ErrorUploadFailed = UploadFaild,
        SdkUploadFail = UploadFaild,
        Error_FileSizeLimited = FileTooLarge,
        RecCloudNotSupportedFileSize = FileTooLarge,
        RecCloudNotSupportedFileType = ExtensionLimited,
        RecCloudQuateNotEnoughQuantity = QuantityLimited,
        UploadQuateQuantityLimited = QuantityLimited,
        Error_FileSizeAndQuantityLimited = QuantityLimited,
        RecCloudQuateNotEnoughStorage = StorageLimited,
        UploadQuateStorageLimited = StorageLimited,
        Error_FileSizeAndStorageLimited = StorageLimited,
        ErrorUnknown = Faild,
        WpsFileCheckFailed = Faild,

        // The names the editor's tools use for the same outcomes.
        Oss_Ok = Success,
        LastProcess = Repeat,
        其他原因 = UploadFaild,
        Vip_End = Inadequate,
        AccountOrToken_Forbid = InvalidToken,
        /// <summary>
        /// 额度检查失败
        /// </summary>
        UploadQuateCommonLimited = -118,
        /// <summary>
        /// Aliases the -118 code declared just above, the only value in this last group that is not
        /// a reuse.
        /// </summary>
        RecCloudQuateCheckFailed = UploadQuateCommonLimited,
    }

    /// <summary>
    /// A separate type whose members match the same-named ResultStatue members in value, so a
    /// numeric cast carries each across unchanged.
    /// </summary>
    public enum EditResultStatue
    {
        Success = 0,
        Repeat = 1,
        UploadFaild = -10,
        Inadequate = -11,
        NetworkError = -12,
        InvalidToken = -13,
        Faild = -14,
        NeedLogin = -15,
    }
}
