/*
 * Provides a lock that admits threads in the order they call Enter, using numbered tickets over a
 * Monitor. Each Enter must be paired with Exit on the same thread.
 */
using System.Threading;

namespace Zenvitor.Utils.VideoGrabber.Infrastructure.Helper
{
    internal class QueuedLock
    {
        private readonly object _innerLock;
        private volatile int _ticketsCount;
        private volatile int _ticketToRide = 1;

        public QueuedLock()
        {
            _innerLock = new object();
        }

        public void Enter()
        {
            //Get ticket.
            var myTicket = Interlocked.Increment(ref _ticketsCount);
            Monitor.Enter(_innerLock);
            while (true)
            {
                // Tickets start at 1 and the turn starts at 1, so the first caller passes at once.
                // Later callers wait; each Exit advances the turn by one and wakes every waiter,
                // and only the waiter holding the next ticket returns.
                if (myTicket == _ticketToRide)
                    return;
                Monitor.Wait(_innerLock);
            }
        }

        public void Exit()
        {
            Interlocked.Increment(ref _ticketToRide);
            Monitor.PulseAll(_innerLock);
            Monitor.Exit(_innerLock);
        }
    }
}
