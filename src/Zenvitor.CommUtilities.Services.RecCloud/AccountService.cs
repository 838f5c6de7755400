/*
 * Reads a user's cloud account through RecCloudAccountServer and checks whether its storage and
 * file-count quotas allow an upload. GetAccountInfo turns the server reply into an AccountInfo, or
 * null on any failure. The synchronous CheckQuateEnough overloads grade that AccountInfo alone,
 * against one file on disk, or against a number of files. The async overloads chain the two steps
 * and return both the account and the verdict in a CheckAccountResult. No state is kept between
 * calls.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class AccountService
    {
        /// <summary>
        /// Pairs the fetched account with its quota verdict, so a caller can show usage figures
        /// without asking the server a second time.
        /// </summary>
        public class CheckAccountResult
        {
            public AccountInfo AccountInfo { get; set; }

            public QuateCheckResult QuateCheckResult { get; set; }
        }
        /// <summary>
        /// Several members share a value, for example Ok, Enough and OK are all 0. Comparing values
        /// works as expected, but which name Enum.ToString gives for a shared value is not defined.
        /// </summary>
        public enum QuateCheckResult
        {
            OK = 0,
            StorageLimited = -1,
            QuantityLimited = -2,

            Error = -100,
            FaildGetAccount = -101,

            // The names the recorder's upload views use.
            Ok = OK,
            Enough = OK,
            ExceedStorageLimit = StorageLimited,
            StorageNotEnough = StorageLimited,
            ExceedQtyLimit = QuantityLimited,
            QuantityNotEnough = QuantityLimited,
            /// <summary>
            /// ExceedLimitDefault, ExceedFileSize and NetworkError have their own values, and none
            /// of the methods here returns them.
            /// </summary>
            ExceedLimitDefault = -3,
            ExceedFileSize = -4,
            NetworkError = -102,
        }

        #region Methods

        /// <summary>
        /// Returns null, after logging, when the reply is missing, has a status other than 200, or
        /// deserializes to null, and also when any step throws. Callers therefore see failures only
        /// as a null result.
        /// </summary>
        public async Task<AccountInfo> GetAccountInfo(string apiToken, string userId)
        {
            try
            {
                var res = await RecCloudAccountServer.GetUserAccount(apiToken, userId);
                if (res != null && res.status == 200)
                {
                    // The data payload is turned into text with ToString and then parsed again as
                    // AuthenticationsResponseData.
                    var data = JsonConvert.DeserializeObject<AuthenticationsResponseData>(res.data.ToString());
                    if (data != null)
                    {
                        return new AccountInfo(data);
                    }
                }
                else
                {
                    if (res != null)
                    {
                        LogHelper.Log.e(res.message);
                    }
                    else
                    {
                        LogHelper.Log.e("authorizationsResponse empty");
                    }
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
            }
            return null;
        }

        /// <summary>
        /// Storage is checked before quantity, so an account that has used up both is reported as
        /// StorageLimited.
        /// </summary>
        public QuateCheckResult CheckQuateEnough(AccountInfo accountInfo)
        {
            try
            {
                if (accountInfo != null)
                {
                    // The comparison is >=, so an account sitting exactly at its limit is already
                    // refused. With used 10 and total 10 the result is StorageLimited.
                    if (accountInfo.StorageInfo.Used >= accountInfo.StorageInfo.Total)
                    {
                        LogHelper.Log.i($"storage used:{accountInfo.StorageInfo.Used}, total:{accountInfo.StorageInfo.Total}");
                        return QuateCheckResult.StorageLimited;
                    }
                    if (accountInfo.QuantityInfo.Used >= accountInfo.QuantityInfo.Total)
                    {
                        LogHelper.Log.i($"quantity used:{accountInfo.QuantityInfo.Used}, total:{accountInfo.QuantityInfo.Total}");
                        return QuateCheckResult.QuantityLimited;
                    }
                    return QuateCheckResult.OK;
                }
                else
                {
                    LogHelper.Log.e("account info empty!");
                    return QuateCheckResult.Error;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                return QuateCheckResult.Error;
            }
        }

        /// <summary>
        /// Checks whether one more file of this size still fits. A missing file makes
        /// FileInfo.Length throw, and that ends in Error. A null account also falls through to
        /// Error.
        /// </summary>
        public QuateCheckResult CheckQuateEnough(string filePath, AccountInfo accountInfo) 
        {
            try
            {
                var longSize = new System.IO.FileInfo(filePath).Length;
                if (longSize < 0)
                {
                    return QuateCheckResult.Error;
                }
                ulong fileSize = (ulong)longSize;
                if (accountInfo != null)
                {
                    // The comparison is strict >, so an upload that fills storage exactly is
                    // allowed. With used 900, a 100-byte file and total 1000, 1000 > 1000 is
                    // false, so the file passes.
                    if (accountInfo.StorageInfo.Used + fileSize > (ulong)accountInfo.StorageInfo.Total)
                    {
                        return QuateCheckResult.StorageLimited;
                    }
                    // Counts the single file as one more item against the quantity quota.
                    if (accountInfo.QuantityInfo.Used + 1 > (ulong)accountInfo.QuantityInfo.Total)
                    {
                        return QuateCheckResult.QuantityLimited;
                    }
                    return QuateCheckResult.OK;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
            }
            return QuateCheckResult.Error;
        }

        /// <summary>
        /// Checks a batch of files by count only; file sizes do not enter into it.
        /// </summary>
        public QuateCheckResult CheckQuateEnough(uint fileCount, AccountInfo accountInfo)
        {
            try
            {
                if (accountInfo != null)
                {
                    // Here storage fails only when Used already exceeds Total, so an account
                    // exactly at its storage limit still passes this check.
                    if (accountInfo.StorageInfo.Used >  accountInfo.StorageInfo.Total)
                    {
                        return QuateCheckResult.StorageLimited;
                    }
                    // With used 8, fileCount 3 and total 10, 11 > 10 gives QuantityLimited.
                    if (accountInfo.QuantityInfo.Used + fileCount > accountInfo.QuantityInfo.Total)
                    {
                        return QuateCheckResult.QuantityLimited;
                    }
                    return QuateCheckResult.OK;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
            }
            return QuateCheckResult.Error;
        }

        /// <summary>
        /// Unlike the other async overloads, this one throws on an empty userId and has no catch. A
        /// failed account fetch is reported as Error, because CheckQuateEnough(null) returns Error,
        /// not FaildGetAccount.
        /// </summary>
        public async Task<CheckAccountResult> CheckQuateEnough(string apitoken,string userId)
        {
            if (string.IsNullOrEmpty(userId))
            {
                throw new Exception("Please send userId.");
            }
            var accountInfo = await GetAccountInfo(apitoken, userId);

            CheckAccountResult checkAccountResult = new CheckAccountResult();
            checkAccountResult.QuateCheckResult = QuateCheckResult.Error;
            checkAccountResult.AccountInfo = accountInfo;
            checkAccountResult.QuateCheckResult = CheckQuateEnough(accountInfo);
            return checkAccountResult;
        }

        /// <summary>
        /// The file check runs even when the account fetch failed, and its Error result is then
        /// replaced by FaildGetAccount. That lets callers tell a failed fetch from a failed check.
        /// </summary>
        public async Task<CheckAccountResult> CheckQuateEnough(string filePath, string apitoken, string userId)
        {
            CheckAccountResult checkAccountResult = new CheckAccountResult();
            checkAccountResult.QuateCheckResult = QuateCheckResult.Error;
            try
            {
                var accountInfo = await GetAccountInfo(apitoken, userId);
                checkAccountResult.AccountInfo = accountInfo;
                
                checkAccountResult.QuateCheckResult = CheckQuateEnough(filePath, accountInfo);
                if (accountInfo != null)
                {
                    return checkAccountResult;
                }
                else
                {
                    checkAccountResult.QuateCheckResult = QuateCheckResult.FaildGetAccount;
                    return checkAccountResult;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                checkAccountResult.QuateCheckResult = QuateCheckResult.Error;
                return checkAccountResult;
            }
            
        }

        /// <summary>
        /// Works like the file-path overload but checks by file count. A null account again ends as
        /// FaildGetAccount.
        /// </summary>
        public async Task<CheckAccountResult> CheckQuateEnough(uint fileCount, string apitoken, string userId)
        {
            CheckAccountResult checkAccountResult = new CheckAccountResult();
            checkAccountResult.QuateCheckResult = QuateCheckResult.Error;
            try
            {
                var accountInfo = await GetAccountInfo(apitoken, userId);
                checkAccountResult.AccountInfo = accountInfo;

                checkAccountResult.QuateCheckResult = CheckQuateEnough(fileCount, accountInfo);
                if (accountInfo != null)
                {
                    return checkAccountResult;
                }
                else
                {
                    checkAccountResult.QuateCheckResult = QuateCheckResult.FaildGetAccount;
                    return checkAccountResult;
                }
            }
            catch (Exception ex)
            {
                LogHelper.Log.e(ex.ToString());
                checkAccountResult.QuateCheckResult = QuateCheckResult.Error;
                return checkAccountResult;
            }

        }
        #endregion
    }
}
