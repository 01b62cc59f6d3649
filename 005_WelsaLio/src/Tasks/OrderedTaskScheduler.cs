namespace WelsaLio.Tasks;

/// <summary>
/// Runs the queued tasks one at a time, in the order they were queued, on the thread pool.
/// </summary>
public sealed class OrderedTaskScheduler : TaskScheduler
{
    /// <summary>
    /// The scheduler whose queue the current thread is running, if any.
    /// </summary>
    [ThreadStatic]
    private static OrderedTaskScheduler t_running;
    private readonly LinkedList<Task> _tasks = new LinkedList<Task>();
    private bool _running;

    public override int MaximumConcurrencyLevel => 1;

    protected override void QueueTask(Task task)
    {
        lock (_tasks)
        {
            _tasks.AddLast(task);
            if (_running)
                return;
            _running = true;
        }
        ThreadPool.UnsafeQueueUserWorkItem(_ => RunQueued(), null);
    }

    private void RunQueued()
    {
        t_running = this;
        while (true)
        {
            Task task;
            lock (_tasks)
            {
                if (_tasks.Count == 0)
                {
                    _running = false;
                    t_running = null;
                    return;
                }
                task = _tasks.First.Value;
                _tasks.RemoveFirst();
            }
            TryExecuteTask(task);
        }
    }

    /// <summary>
    /// Inlines only on the thread that is running this queue (a task waiting on another one of
    /// this scheduler), so a task never overtakes the ones queued before it elsewhere.
    /// </summary>
    protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
    {
        if (t_running != this)
            return false;
        if (taskWasPreviouslyQueued)
        {
            lock (_tasks)
            {
                if (!_tasks.Remove(task))
                    return false;
            }
        }
        return TryExecuteTask(task);
    }

    protected override IEnumerable<Task> GetScheduledTasks()
    {
        lock (_tasks)
            return _tasks.ToArray();
    }
}
