/*
 * Lets callers enter scopes guarded by a Barrier and runs a callback once when disposed, after
 * active scopes end. Each entry adds a participant and signals, so it proceeds only after
 * participants already inside have left. Dispose waits the same way, runs the callback, then
 * clears the barrier so later entries fail.
 */
using System;
using System.Threading;

namespace WelsaLio
{
	public sealed class BarrierSynchronizationObject : IDisposable
	{
		private readonly Action _onDispose;
		private int _disposed = 0;

		public BarrierSynchronizationObject(Action onDispose)
		{
			_onDispose = onDispose;
		}

		private Barrier? _barrier = new (participantCount: 0);

		private bool TryGetBarrier(out Barrier udpteBarrier)
		{
			udpteBarrier = Volatile.Read(ref _barrier);
			if (udpteBarrier == null) return false;
			udpteBarrier.AddParticipant();
			// With only this participant the phase completes at once; otherwise this blocks until
			// every earlier holder has signaled or removed itself through
			// PartecipantScope.Dispose.
			udpteBarrier.SignalAndWait();
			return true;
		}

		private bool IsDisposed()
		{
			return Volatile.Read(ref _disposed) > 0;
		}
		
		private bool TryEndDisposable()
		{
			var earlyExit = Interlocked.CompareExchange(ref _disposed, 1, 0) > 0;
			return !earlyExit;
		}

		/// <remarks> while holding disposeLock is not advised to hold the returned scope for too much time, 
		/// other wise ending update will have to wait a loong while which can easily provoke timeouts</remarks>
		public bool TryEnterBarrier(out PartecipantScope scope)
		{
			scope = default;
			
			var hasBarrier = TryGetBarrier(out var barrier);
			if (IsDisposed())
			{
				// Undoes the participant added above so waiters are not held up by it.
				if (hasBarrier) barrier.RemoveParticipant();
				return false;
			}

			scope = new PartecipantScope(barrier);
			return true;
		}

		public void Dispose()
		{
			if (!TryEndDisposable())
			{
				return;
			}

			TryGetBarrier(out var barrier);
			_onDispose();

			barrier.RemoveParticipant();

			System.Threading.Interlocked.Exchange(ref _barrier, null);
		}

		public readonly struct PartecipantScope : IDisposable
		{
			private readonly Barrier _barrier;

			public PartecipantScope(Barrier barrier)
			{
				_barrier = barrier;
			}

			public void Dispose()
			{
				_barrier.RemoveParticipant();
			}
		}
	}
}
