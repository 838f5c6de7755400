/*
 * Non-generic comparer that also carries a settable property name.
 */
#region using directives

using System.Collections;

#endregion

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Interfaces
{
    public interface IPropertyComparer : IComparer
    {
        string PropertyName { get; set; }

    }
}
