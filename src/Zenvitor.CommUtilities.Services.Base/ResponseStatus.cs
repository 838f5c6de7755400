namespace Zenvitor.CommUtilities.Services.Base
{
    /// <summary>
    /// Mirrors the HTTP status codes the service returns.
    /// </summary>
    public enum ResponseStatus
    {
        Success = 200,                // 正常结果
        BadRequest = 400,             // 参数错误
        Unauthorized = 401,           // API Key错误或认证失败
        NotFound = 404,               // 找不到结果
        RequestEntityTooLarge = 413,  // 文件过大
        Frequently = 429,             // 请求过于频繁
        InternalServerError = 500     // 程序错误
    }
}
