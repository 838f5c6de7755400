using System.Windows.Threading;

namespace Zenvitor.Media.Editing {
    public static class Lib {
        private static Dispatcher currentDispatcher;

        /// <summary>
        /// Holds the dispatcher that the program shares for its UI work; until one is set, the
        /// running WPF application's.
        /// </summary>
        public static Dispatcher CurrentDispatcher
        {
            get => currentDispatcher ?? System.Windows.Application.Current?.Dispatcher;
            set => currentDispatcher = value;
        }
    }
}
