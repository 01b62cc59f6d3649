/*
 * Exposes a task that completes on the first Ctrl+C press instead of letting the process
 * terminate. One waiter is created with the class, so every caller receives the same task.
 */
namespace WelsaLio;

public static class ConsoleUtilities
{
	private static readonly CtrlCWaiter _ctrlCWaiter = new CtrlCWaiter();

	public static Task WaitOnCtrlCToExitAsync()
	{
		return _ctrlCWaiter.GetTask();
	}

	private sealed class CtrlCWaiter
	{
		private readonly TaskCompletionSource<int> _tcs;
		private readonly ConsoleCancelEventHandler _handler;

		public CtrlCWaiter()
		{
			_tcs = new TaskCompletionSource<int>();
			_handler = new ConsoleCancelEventHandler(OnCancelKeyPress);
			Console.CancelKeyPress += _handler;
		}

		private void OnCancelKeyPress(object? sender, ConsoleCancelEventArgs args)
		{
			// Setting Cancel keeps the process alive after the key press.
			args.Cancel = true;
			// After unsubscribing, later presses get default handling and SetResult cannot run
			// twice.
			Console.CancelKeyPress -= _handler;
			_tcs.SetResult(0);
		}

		public Task GetTask()
		{
			return _tcs.Task;
		}
	}
}
