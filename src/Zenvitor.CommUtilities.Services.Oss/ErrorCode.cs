namespace Zenvitor.CommUtilities.Services.Oss
{
    /// <summary>
    /// 服务返回的错误码
    /// </summary>
    public enum ErrorCode
    {
        /// <summary>
        /// 没有错误
        /// </summary>
        NoError = 0,

        /// <summary>
        /// 解析错误
        /// </summary>
        ResponseError = -10,

        /// <summary>
        /// Response为空
        /// </summary>
        ResponseEmpty = -11,

        /// <summary>
        /// oss上传失败
        /// </summary>
        OssUploadFaild = -20,

        /// <summary>
        /// oss连接异常
        /// </summary>
        OssException = -21,

        /// <summary>
        /// 参数错误
        /// </summary>
        ParamError = -40,

        /// <summary>
        /// 获取Token异常
        /// </summary>
        GetTokenFaild = -50,

        /// <summary>
        /// 请求失败
        /// </summary>
        Faild = -60,

        /// <summary>
        /// 网络错误
        /// </summary>
        NetworkError = -70,

        /// <summary>
        /// 拒绝访问
        /// </summary>
        AccessDenied = -80

    }

    /// <summary>
    /// ErrorCode values under the names the callers compare with.
    /// </summary>
    public static class OssServicesErrorCode
    {
        public const ErrorCode AccessDenied = ErrorCode.AccessDenied;
    }
}
