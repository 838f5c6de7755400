/*
 * Event data holding an old and a new value of one shared type, each defaulting when omitted.
 */
namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper {
    public class DataChangedEventArgs<TData> : DataChangedEventArgs<TData, TData> {
        internal DataChangedEventArgs(TData oldData = default(TData), TData newData = default(TData)) : base(oldData, newData) { }
    }
}
