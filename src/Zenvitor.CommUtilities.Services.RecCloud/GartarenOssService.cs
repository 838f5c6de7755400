/*
 * Gets upload credentials for the object store, keyed to a kind of edit task. Before GetOssToken
 * is called, EditType must be set on the instance: GetEditTypeCode turns it into a numeric task
 * type, and the file names are then sent together with that code to GartarenOssServer.
 */
using Zenvitor.CommUtilities.Services.Base;
using Zenvitor.CommUtilities.Services.Oss;
using Zenvitor.CommUtilities.Services.Oss.Models;
using Zenvitor.CommUtilities.Services.RecCloud.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
	internal class GartarenOssService : OssServiceBase<GartarenVideoOssResourceData>
	{
		#region Overrides

		public EditType EditType { get; set; }

		protected async override Task<OssToken> GetOssToken(List<string> formatFileNames, string apiToken)
		{
			// The default case of GetEditTypeCode gives 0, so an unset or unlisted EditType is
			// rejected here. This throw happens before the try, so it is not wrapped.
			var task_type = GetEditTypeCode(EditType);
            if (task_type == 0)
            {
                throw new Exception("Please set EditType first.");
            }

			var request = new GartarenOssAuthorizationsRequest
			{
				filenames = formatFileNames,
				task_type = task_type.ToString()
			};

			// Every failure inside this block, including the ones raised for a bad status, is
			// caught below and rethrown as "Request token faild.". When the caught exception has
			// an inner exception, that inner one is attached in place of the caught one.
			try
			{
				var response = await GartarenOssServer.GetOssAuthorization(apiToken, request);
				if (response != null && response.status == 200)
				{
					var ossToken = JsonConvert.DeserializeObject<OssToken>(response.data.ToString());
					if (ossToken != null)
					{
						return ossToken;
					}
				}
				else
				{
					if (response != null)
					{
						throw ExceptionFactory.CreateException(ErrorCode.Faild, response.message, "", "");
					}
					else
					{
						throw ExceptionFactory.CreateException(ErrorCode.Faild, "Unkown server error.", "", "");
					}
				}
			}
			catch (Exception ex)
			{
				if (ex.InnerException != null)
				{
					throw ExceptionFactory.CreateException(ErrorCode.Faild, "Request token faild.", "", "", ex.InnerException);
				}
				else
				{
					throw ExceptionFactory.CreateException(ErrorCode.Faild, "Request token faild.", "", "", ex);
				}
			}

			// Reached only when the status is 200 but the payload deserializes to null.
			return null;
		}

		#endregion Overrides

		/// <summary>
		/// Only Trim, Crop, Merge and SpeechToText have codes. Every other value maps to 0, which
		/// GetOssToken treats as "not set".
		/// </summary>
		private int GetEditTypeCode(EditType editType)
		{
			switch (editType)
			{
				case EditType.Trim:
					return 402;

				case EditType.Crop:
					return 403;

				case EditType.Merge:
					return 404;

				case EditType.SpeechToText:
					return 201;
				default:
					return 0;
			}
		}

		#region

		/// <summary>
		/// The host comes from ServicesConfig.UseEndPoint, which is read on each call.
		/// </summary>
		protected override string GetOssTokenServerUrl()
		{
            return "https://"+ ServicesConfig.UseEndPoint + "/authorizations/oss";
		}

		#endregion
	}
}
