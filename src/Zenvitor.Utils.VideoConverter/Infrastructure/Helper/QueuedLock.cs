/*
 * A first-come, first-served lock: Enter draws a numbered ticket and blocks until that number is
 * served, returning while still holding the monitor. Exit, called afterwards by the same thread,
 * advances the served number and releases the monitor.
 */
using System.Threading;

namespace Zenvitor.Utils.VideoConverter.Infrastructure.Helper {
    internal class QueuedLock {
        private readonly object _innerLock;
        private volatile int _ticketsCount;
        private volatile int _ticketToRide = 1;

        public QueuedLock() {
            _innerLock = new object();
        }

        public void Enter() {
            int myTicket = Interlocked.Increment(ref _ticketsCount);
            Monitor.Enter(_innerLock);
            while (true) {
                if (myTicket == _ticketToRide) {
                    return;
                }
                // Wait gives up the monitor until Exit pulses, then the loop checks again whether
                // this ticket is now being served.
                Monitor.Wait(_innerLock);
            }
        }

        public void Exit() {
            Interlocked.Increment(ref _ticketToRide);
            Monitor.PulseAll(_innerLock);
            Monitor.Exit(_innerLock);
        }
    }
}
