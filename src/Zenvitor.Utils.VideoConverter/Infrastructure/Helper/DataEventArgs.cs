using System;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper {
    /// <summary>
    /// Factories for the event arguments below; the constructors are internal.
    /// </summary>
    public static class DataChangedEventArgs {
        public static DataChangedEventArgs<TOld, TNew> CreateDiffTypes<TOld, TNew>(TOld oldData = default(TOld), TNew newData = default(TNew)) {
            return new DataChangedEventArgs<TOld, TNew>(oldData, newData);
        }

        public static DataChangedEventArgs<TData> Create<TData>(TData oldData = default(TData), TData newData = default(TData)) {
            return new DataChangedEventArgs<TData>(oldData, newData);
        }
    }

    /// <summary>
    /// Old and new values of a change, fixed at construction.
    /// </summary>
    public class DataChangedEventArgs<TOld, TNew> : EventArgs {
        internal DataChangedEventArgs(TOld oldData = default(TOld), TNew newData = default(TNew)) {
            OldData = oldData;
            NewData = newData;
        }

        public TOld OldData { get; private set; }

        public TNew NewData { get; private set; }
    }

    public static class DataEventArgs {
        public static DataEventArgs<TData> Create<TData>(TData data = default(TData)) {
            return new DataEventArgs<TData>(data);
        }
    }

    /// <summary>
    /// A single value; a handler may replace it for the code that raised the event.
    /// </summary>
    public class DataEventArgs<TData> : EventArgs {
        internal DataEventArgs(TData data = default(TData)) {
            Data = data;
        }

        public TData Data { get; set; }
    }
}
