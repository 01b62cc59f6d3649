/*
 * Grants a fixed number of retries, counted down by a CountdownEvent, and times the interval since
 * the last granted retry with a Stopwatch. With initialCount 2, Retry returns true, true, then
 * false until Reset restores the count. With 0 the event starts set, so Retry always returns
 * false.
 */
using System;
using System.Diagnostics;
using System.Threading;

namespace WelsaLio
{
    public class TimedRetry
    {
        private readonly int maxRetries;
        private readonly CountdownEvent counter;

        private readonly Stopwatch last = new Stopwatch();

        public TimedRetry(int initialCount)
        {
            if (initialCount < 0)
            {
                throw new ArgumentOutOfRangeException(nameof(initialCount));
            }

            maxRetries = initialCount;
            counter = new CountdownEvent(maxRetries);
        }

        public bool Retry()
        {
            if (counter.IsSet)
            {
                return false;
            }

            counter.Signal();
            last.Restart();
            return true;
        }

        public void Reset()
        {
            counter.Reset();
        }

        public bool IsRetring => counter.CurrentCount < counter.InitialCount;

        public TimeSpan Elapsed => last.Elapsed;
    }
}
