/*
 * Runs a subclass's DispatchHandler on the main thread of a given JoinableTaskFactory and returns
 * its result, either blocking through Run or as a JoinableTask through RunAsync. The factory is
 * stored in a field before each call because the single dispatcher delegate, built in the
 * constructor, reads it when it runs. Cleanup clears that field and then the subclass state.
 */
using System;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Microsoft.VisualStudio.Threading;

namespace WelsaLio.Threading
{
    public abstract class DispatchableContextBase<T>
    {
        private readonly Func<Task<T>> dispatcher;

        [System.Diagnostics.CodeAnalysis.AllowNull]
        private JoinableTaskFactory taskFactory;

        public DispatchableContextBase()
        {
            dispatcher = async () =>
            {
                // DispatchHandler runs only after this switch, so it always executes on the
                // factory's main thread.
                await taskFactory.SwitchToMainThreadAsync();

                return DispatchHandler();
            };
        }

        protected abstract void CleanupState();

        protected abstract T DispatchHandler();

        internal void Cleanup()
        {
            taskFactory = null!;
            CleanupState();
        }

        public T Dispatch(JoinableTaskFactory taskFactory)
        {
            if (taskFactory is null)
            {
                throw new ArgumentNullException(nameof(taskFactory));
            }

            this.taskFactory = taskFactory;

            return this.taskFactory.Run(dispatcher);
        }

        public JoinableTask DispatchAsync(JoinableTaskFactory taskFactory)
        {
            if (taskFactory is null)
            {
                throw new ArgumentNullException(nameof(taskFactory));
            }

            this.taskFactory = taskFactory;

            return this.taskFactory.RunAsync(dispatcher);
        }
    }
}
