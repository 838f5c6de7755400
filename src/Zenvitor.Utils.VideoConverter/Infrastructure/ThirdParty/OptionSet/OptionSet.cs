/*
 * Declares a callback taking a key and a value, and whether an option takes no value, an optional
 * value or a required value.
 */
#region using directives

using System;
using System.Diagnostics.CodeAnalysis;
using Zenvitor.Utils.VideoConverter.Infrastructure.Api;
using segment = System.ArraySegment<string>;

#endregion

namespace Zenvitor.Utils.VideoConverter.Infrastructure.ThirdParty.OptionSet
{
    public delegate void OptionAction<TKey, TValue>(TKey key, TValue value);
    public enum OptionValueType
    {
        None,
        Optional,
        Required,
    }
}
