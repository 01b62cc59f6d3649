/*
 * Three sealed context classes hold one, two or three state values plus an Action taking the same
 * types, and dispatch by calling that Action with the stored values in order. DispatchHandler
 * throws ArgumentNullException when no handler has been assigned, and CleanupState sets every
 * state value and the handler back to their defaults.
 */
using System;

namespace WelsaLio.Threading
{
    public sealed class DispatchableContext<T1> : DispatchableContextBase
    {
        public T1 State1 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        /// <summary>
        /// Starts as null, so a handler must be set before dispatching; AllowNull on the setter
        /// lets callers assign null back without a nullable warning.
        /// </summary>
        public Action<T1> Handler { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        protected override void CleanupState()
        {
            // Resetting to default drops the references to the state objects and to the delegate
            // with its captured targets, so a cleared instance keeps none of them alive.
            State1 = default!;
            Handler = default!;
        }

        protected override void DispatchHandler()
        {
            // Checked here so a missing handler is reported with the Handler name rather than as a
            // NullReferenceException from the invocation.
            if (Handler is null)
            {
                throw new ArgumentNullException(nameof(Handler));
            }

            Handler(State1);
        }
    }

    public sealed class DispatchableContext<T1, T2> : DispatchableContextBase
    {
        public T1 State1 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        public T2 State2 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        public Action<T1, T2> Handler { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        protected override void CleanupState()
        {
            State1 = default!;
            State2 = default!;
            Handler = default!;
        }

        protected override void DispatchHandler()
        {
            if (Handler is null)
            {
                throw new ArgumentNullException(nameof(Handler));
            }

            Handler(State1, State2);
        }
    }

    public sealed class DispatchableContext<T1, T2, T3> : DispatchableContextBase
    {
        public T1 State1 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        public T2 State2 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        public T3 State3 { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        public Action<T1, T2, T3> Handler { get; [param: System.Diagnostics.CodeAnalysis.AllowNull] set; } = default!;

        protected override void CleanupState()
        {
            State1 = default!;
            State2 = default!;
            State3 = default!;
            Handler = default!;
        }

        protected override void DispatchHandler()
        {
            if (Handler is null)
            {
                throw new ArgumentNullException(nameof(Handler));
            }

            Handler(State1, State2, State3);
        }
    }
}
