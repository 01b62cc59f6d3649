/*
 * Wraps a Process so that its start and its exit are reported through the Started and Exited
 * events. Start runs the process, raises Started and attaches a continuation to an internal
 * completion task. That task completes either with the exit code, when the process's own Exited
 * event fires, or with a TimeoutException when a one-minute monitor armed by Kill expires first.
 * The continuation then raises Exited with the code, or with int.MinValue if the task faulted.
 */
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace WelsaLio.External
{
    /// <summary>
    /// A managed wrapper around a worker process.
    /// </summary>
    internal sealed class WorkerProcess : IDisposable
    {
        private readonly Process _process;
        /// <summary>
        /// Built once in the constructor, so Start and RegisterExitCompletionMonitor pass the same
        /// delegate instances on every use.
        /// </summary>
        private readonly Action<Task<int>> _exitCompletionContinuation;
        private readonly WaitOrTimerCallback _waitRegisteredCallback;

        /// <summary>
        /// Set by Kill and never cleared here; while it is non-null, Kill throws.
        /// </summary>
        private RegisteredWaitHandle? _exitWaitRegistered;

        private EventHandler? _started;
        private EventHandler<WorkerProcessExitedEventArgs>? _exited;

        private Task _executionTask;
        /// <summary>
        /// Only the first outcome sticks, either the exit code or the timeout fault; the Try calls
        /// make whichever comes later a no-op.
        /// </summary>
        private readonly TaskCompletionSource<int> _exitCompletionSource = new TaskCompletionSource<int>();

        public WorkerProcess(Process process)
        {
            _waitRegisteredCallback = WaitRegisteredCallback;
            _exitCompletionContinuation = ExitCompletionContinuation;
            _process = process;
            // Without this the Process never raises Exited, and the completion task would only end
            // through the Kill timeout.
            _process.EnableRaisingEvents = true;
            _process.Exited += Process_Exited;
        }

        public event EventHandler Started
        {
            add
            {
                // Lock-free add: the CompareExchange is retried until no other thread has replaced
                // _started between the read and the write.
                EventHandler started = _started;
                EventHandler newStarted;
                do
                {
                    newStarted = started;
                    var updatedStarted = (EventHandler)Delegate.Combine(newStarted, value);
                    started = Interlocked.CompareExchange(ref _started, updatedStarted, newStarted);
                }
                while (started != newStarted);
            }
            remove
            {
                EventHandler started = _started;
                EventHandler newStarted;
                do
                {
                    newStarted = started;
                    var updatedStarted = (EventHandler)Delegate.Remove(newStarted, value);
                    started = Interlocked.CompareExchange(ref _started, updatedStarted, newStarted);
                }
                while (started != newStarted);
            }
        }

        public event EventHandler<WorkerProcessExitedEventArgs> Exited
        {
            add
            {
                // Same compare-and-swap retry as Started, so concurrent subscribers are not lost.
                EventHandler<WorkerProcessExitedEventArgs> exited = _exited;
                EventHandler<WorkerProcessExitedEventArgs> newExited;
                do
                {
                    newExited = exited;
                    var updatedExited = (EventHandler<WorkerProcessExitedEventArgs>)Delegate.Combine(
                        newExited,
                        value);
                    exited = Interlocked.CompareExchange(ref _exited, updatedExited, newExited);
                }
                while (exited != newExited);
            }
            remove
            {
                EventHandler<WorkerProcessExitedEventArgs> exited = _exited;
                EventHandler<WorkerProcessExitedEventArgs> newExited;
                do
                {
                    newExited = exited;
                    var updatedExited = (EventHandler<WorkerProcessExitedEventArgs>)Delegate.Remove(newExited, value);
                    exited = Interlocked.CompareExchange(ref _exited, updatedExited, newExited);
                }
                while (exited != newExited);
            }
        }

        private void WaitRegisteredCallback(object? state, bool timedOut)
        {
            // True when 60000 ms pass without the completion task's wait handle being signalled.
            if (timedOut)
            {
                // Only sets if we haven't signaled that we exited already.
                _ = _exitCompletionSource.TrySetException(new TimeoutException());
            }

            // _should_ not be replaced twice.
            _ = _exitWaitRegistered?.Unregister(null);
        }

        private void ExitCompletionContinuation(Task<int> t)
        {
            // A fault here can only be the timeout, so int.MinValue marks that no real exit code
            // exists.
            if (t.IsFaulted)
            {
                _exited?.Invoke(this, new WorkerProcessExitedEventArgs(int.MinValue, false));
                return;
            }
            _exited?.Invoke(this, new WorkerProcessExitedEventArgs(t.Result, false));
        }

        /// <summary>
        /// Runs on whatever thread the Process raises Exited from, and reads ExitCode from the
        /// wrapped Process.
        /// </summary>
        private void Process_Exited(object? _, EventArgs __)
        {
            // Only sets if we haven't already reported a timeout.
            _ = _exitCompletionSource.TrySetResult(Wait().ExitCode);
        }

        private void RegisterExitCompletionMonitor()
        {
            // executeOnlyOnce is true, so the callback fires at most once: on signal, or after
            // 60_000 ms (one minute).
            _exitWaitRegistered = ThreadPool.RegisterWaitForSingleObject(
                ((IAsyncResult)_exitCompletionSource.Task).AsyncWaitHandle,
                _waitRegisteredCallback,
                null,
                60_000,
                true);
        }

        public void Start()
        {
            _ = _process.Start();
            _started?.Invoke(this, EventArgs.Empty);
            // Uses the default scheduler, so Exited handlers run on a thread-pool thread. Until
            // Start is called, EnsureExitCompletion stays null.
            EnsureExitCompletion = _exitCompletionSource.Task.ContinueWith(
                _exitCompletionContinuation,
                TaskScheduler.Default);
        }

        public void Close()
        {
            // This only requests a close; no timeout monitor is armed here, unlike Kill.
            _process.CloseMainWindow();
        }

        public void Kill()
        {
            // A second Kill after the first one therefore throws, because the first Kill set the
            // registration.
            if (_exitWaitRegistered != null)
            {
                throw new InvalidOperationException("WorkerProcess has pending wait registrations - to kill, wait for completion first.");
            }
            _process.Kill();
            RegisterExitCompletionMonitor();
        }

        /// <summary>
        /// Returns the wrapped Process at once without blocking.
        /// </summary>
        public Process Wait()
        {
            return _process;
        }

        public Task EnsureExitCompletion
        {
            get
            {
                return _executionTask;
            }
            private set
            {
                _executionTask = value;
            }
        }

        public void Dispose()
        {
            _process.Dispose();
        }
    }
}
