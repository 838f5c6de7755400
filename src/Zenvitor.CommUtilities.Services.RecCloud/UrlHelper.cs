/*
 * Appends a query string to a URL, choosing ? or & by whether the URL already carries a query; one
 * overload takes ready text and the other builds the text from a dictionary.
 */
using System;
using System.Collections.Generic;
using Zenvitor.CommUtilities.Services.Helper;

namespace Zenvitor.CommUtilities.Services.RecCloud
{
    public class UrlHelper
    {
        /// <summary>
        /// url拼接专属的都用这个方法，带?或者&amp;跟参，不要加多余
        /// </summary>
        /// <param name="url"></param>
        /// <param name="query"></param>
        /// <returns></returns>
        public static string Combine(string url,string query)
        {
            if(string.IsNullOrEmpty(query))
            {
                return url;
            }
            // The Uri is parsed only to inspect Query; a relative url makes the constructor throw
            // UriFormatException.
            Uri uri = new Uri(url);
            // Example: a url ending in /a?b=1 with query c=2 gives /a?b=1&c=2; without ?b=1 it
            // gives /a?c=2.
            if (!string.IsNullOrEmpty(uri.Query))
            {
                //如果原来存在参数
                return url + "&"+query;
            }
            else
            {
                return url + "?"+query;
            }
        }
        //字典拼接形式的query
        public static string Combine(string url,Dictionary<object,object>param)
        {
            // Parses url before checking the query, so unlike the string overload, an empty
            // dictionary still requires an absolute url.
            Uri uri = new Uri(url);
            var query = Utils.ParseQueryStringFromDictionary(param);
            if (string.IsNullOrEmpty(query))
            {
                return url;
            }
            if (!string.IsNullOrEmpty(uri.Query))
            {
                //如果原来存在参数
                return url + "&" + query;
            }
            else
            {
                return url + "?" + query;
            }
        }
    }
}
