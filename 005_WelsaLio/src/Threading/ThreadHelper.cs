/*
 * Runs async functions through JoinableTaskFactory instances of two kinds. The
 * RunTaskSynchronously overloads block the calling thread until the function's task completes and
 * return its result. CreateJoinableTask starts the function without blocking. All of these use a
 * factory kept per thread. Initialize separately builds one shared context and factory, which
 * Context and TaskFactory hand out and refuse to return before Initialize has run.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.VisualStudio.Threading;

namespace WelsaLio.Threading
{
    public static class ThreadHelper
    {
        private static JoinableTaskContext _context;

        private static JoinableTaskFactory? _mainThreadTaskFactory;

        /// <summary>
        /// The factory is created lazily on the first access from each thread, and a
        /// JoinableTaskContext built without arguments treats the current thread as its main
        /// thread, so every thread gets its own context with itself as the main thread.
        /// </summary>
        private static readonly ThreadLocal<JoinableTaskFactory> s_taskFactory =
            new ThreadLocal<JoinableTaskFactory>(() => new JoinableTaskFactory(new JoinableTaskContext()));

        public static void RunTaskSynchronously(
            Func<Task> asyncFunction
        )
        {
            var taskFactory = s_taskFactory.Value;

            taskFactory.Run(asyncFunction);
        }

        public static void RunTaskSynchronously<T>(Func<T, Task> asyncFunction, T arg1)
        {
            var taskFactory = s_taskFactory.Value;

            taskFactory.Run(() => asyncFunction(arg1));
        }

        public static TRet RunTaskSynchronously<T, TRet>(
            Func<T, Task<TRet>> asyncFunction,
            T arg1
        )
        {
            var taskFactory = s_taskFactory.Value;

            return taskFactory.Run(() => asyncFunction(arg1));
        }

        public static TRet RunTaskSynchronously<T1, T2, TRet>(
            Func<T1, T2, Task<TRet>> asyncFunction,
            T1 arg1,
            T2 arg2
        )
        {
            var taskFactory = s_taskFactory.Value;

            return taskFactory.Run(() => asyncFunction(arg1, arg2));
        }

        public static JoinableTask CreateJoinableTask(Func<Task> asyncFunction)
        {
            var taskFactory = s_taskFactory.Value;

            return taskFactory.RunAsync(asyncFunction);
        }

        public static void Initialize()
        {
            // A second Initialize throws, so the shared context is created only once and captures
            // whichever thread calls it as the main thread.
            if (_context is not null)
            {
                throw new InvalidOperationException();
            }

            _context = new JoinableTaskContext();
            _mainThreadTaskFactory = new JoinableTaskFactory(_context);
        }

        public static JoinableTaskContext Context
        {
            get
            {
                if (_context is null)
                {
                    throw new InvalidOperationException("main thread id is null");
                }

                return _context;
            }
        }

        public static JoinableTaskFactory TaskFactory
        {
            get
            {
                if (_mainThreadTaskFactory is null)
                {
                    throw new InvalidOperationException("main thread id is null");
                }

                return _mainThreadTaskFactory;
            }
        }
    }
}
