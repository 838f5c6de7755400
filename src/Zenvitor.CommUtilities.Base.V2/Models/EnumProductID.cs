/*
 * Defines a product ID enumeration whose only member is NONE.
 */
using Newtonsoft.Json;

using System.Web;

namespace Zenvitor.CommUtilities.Base.V2.Models
{
    public enum EnumProductID
    {
        /// <summary>
        /// Zero makes NONE the default value of any unassigned EnumProductID.
        /// </summary>
        NONE = 0,
    }
}
