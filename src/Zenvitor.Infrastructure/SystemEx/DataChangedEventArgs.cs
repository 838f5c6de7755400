/*
 * Narrows the two-type change event arguments to the case where the old and new data share one
 * type.
 */
namespace Zenvitor.Infrastructure.SystemEx
{
    public class DataChangedEventArgs<TData> : DataChangedEventArgs<TData, TData>
    {
        public DataChangedEventArgs(TData oldData = default(TData), TData newData = default(TData))
            : base(oldData, newData)
        {
        }
    }
}
