/*
 * Drives a state machine over enum values using a fixed table of state descriptions, where each
 * description lists the states it may move to. The constructor resolves the starting value to its
 * description. Move then advances only along the current description's listed transitions, under a
 * lock so concurrent moves see a consistent current state. Lookups use a linear search of the
 * table with the enum's default equality.
 */
using System;
using System.Collections.Generic;
using WelsaLio.Enums;

namespace WelsaLio {
    /// <summary>
    /// Pairs one state with the states reachable from it, and keeps the given transitions array by
    /// reference.
    /// </summary>
    public sealed class StateDescription<T> where T : Enum {
        private readonly T state;
        private readonly T[] transitions;

        public StateDescription (T state, T[] validTransitions) {
            this.state = state;
            transitions = validTransitions;
        }

        public T State => state;

        public T[] Transitions => transitions;
    }

    public sealed class StateMachine<T> where T : Enum {
        private readonly T startingState;
        private readonly StateDescription<T>[] descriptions;

        private StateDescription<T> current;

        private readonly object syncRoot = new();

        private readonly EnumNamesCache<T> enumNames = new();

        public StateMachine (StateDescription<T>[] stateDescriptions, T startingValue) {
            startingState = startingValue;
            descriptions = stateDescriptions;
            SetState(startingValue);
        }

        private static readonly EqualityComparer<T> Comparer =
            EqualityComparer<T>.Default;
        private void SetState (T state) {
            int index = IndexOf(state);

            // The starting value must have a description, otherwise construction fails with an
            // exception whose message ends with that value.
            if (index < 0) {
                throw new Exception(
                    $"{Strings.Get(1128892647)}{state}");
            }

            current = descriptions[index];
        }

        /// <summary>
        /// Returns the index of the first description whose State equals the value, so later
        /// duplicate entries are never reached, and returns -1 when the state is absent.
        /// </summary>
        private int IndexOf (T state) {
            for (int i = 0; i < descriptions.Length; i++) {
                var description = descriptions[i];
                if (Comparer.Equals(description.State, state)) {
                    return i;
                }
            }

            return -1;
        }
        public void Move (T nextState) {
            lock (syncRoot) {
                bool moved = false;

                // Stops at the first matching transition: if current A lists [B, C], Move(C)
                // checks B, then C, and switches to C's description.
                for (int i = 0; i < current.Transitions.Length && !moved; i++) {
                    var transition = current.Transitions[i];
                    if (Comparer.Equals(transition, nextState)) {
                        int index = IndexOf(nextState);

                        // A listed transition whose target has no description of its own still
                        // fails here, and the current state stays unchanged.
                        if (index < 0) {
                            throw new Exception(
                                $"{Strings.Get(1128892471)}{enumNames[nextState]}{Strings.Get(1128892458)}");
                        }

                        current = descriptions[index];
                        moved = true;
                    }
                }

                // Reaching this point means nextState is not among the current transitions, which
                // includes the case of an empty list.
                if (!moved) {
                    throw new Exception(
                        $"{Strings.Get(1128892501)}{enumNames[current.State]}{Strings.Get(1128892530)}{enumNames[nextState]}");
                }
            }
        }
    }
}
