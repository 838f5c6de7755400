using System.Windows.Threading;

namespace Zenvitor.Media.Editing {
    public static class Lib {
        /// <summary>
        /// Holds the dispatcher that the program shares for its UI work.
        /// </summary>
        public static Dispatcher CurrentDispatcher { get; set; }
    }
}
