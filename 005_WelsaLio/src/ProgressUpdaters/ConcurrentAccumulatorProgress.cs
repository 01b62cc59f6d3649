/*
 * Sums reported increments from any thread and throttles forwarding to the next stage. The first
 * report after a forward sets the in-flight flag and schedules a single forward 100 ms later, and
 * later reports only add to the sum until that forward runs. Forwards run as continuations, with
 * the given token, on an OrderedTaskScheduler shared by all instances. Drain and DrainAsync
 * schedule an immediate forward, so the final total reaches the next stage.
 */
using Microsoft.VisualStudio.Threading;

using WelsaLio.Tasks;

namespace WelsaLio.ProgressUpdaters;

public sealed class ConcurrentAccumulatorProgress : IProgress<long>
{
    private readonly IProgress<long>       nextStage;
    private readonly CancellationToken     token;
    private readonly Action<Task>          CompleteToken;
    private readonly Func<Task>            BeginToken;
    private          long                  accumulator;
    private          int                   reportsInFlight;
    private static   OrderedTaskScheduler  s_scheduler = new OrderedTaskScheduler();

    public ConcurrentAccumulatorProgress(
        IProgress<long>   nextStage,
        CancellationToken token)
    {
        BeginToken        = BeginTokenLocal;
        CompleteToken     = CompleteTokenLocal;
        this.nextStage    = nextStage ?? throw new ArgumentNullException("nextStage");
        this.token        = token;
    }

    void CompleteTokenLocal(Task prev)
    {
        // The flag is cleared before the total is read, so a report that lands after the read
        // schedules a new forward and is not lost.
        Interlocked.Exchange(ref reportsInFlight, 0);
        long value = Volatile.Read(ref accumulator);

        nextStage.Report(value);
    }

    private Task BeginTokenLocal() => BeginTokenLocal(0);
    private Task BeginTokenLocal(int delay)
    {
        var task = delay > 0 ? Task.Delay(delay) : Task.CompletedTask;
        return task.ContinueWith(CompleteToken, token, TaskContinuationOptions.None, s_scheduler);
    }

    public void Report(long value)
    {
        Interlocked.Add(ref accumulator, value);
        var prevValue = Interlocked.CompareExchange(ref reportsInFlight, 1, 0);
        if (prevValue == 0)
        {
            _ = BeginTokenLocal(100);
        }
    }

    public void Drain()
    {
        var jtc          = new JoinableTaskContext();
        var jtf          = new JoinableTaskFactory(jtc);
        var asyncProblem = BeginToken;
        jtf.Run(asyncProblem);
    }

    public Task DrainAsync() => BeginTokenLocal();
}
