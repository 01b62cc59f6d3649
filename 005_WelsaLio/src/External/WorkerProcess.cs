/*
 * Event-argument types report a worker process's start with its process ID, a restart, and an exit
 * with exit code and user flag; all share one abstract base so one handler can take any report.
 */
namespace WelsaLio.External;

public class WorkerProcessExitedEventArgs : WorkerProcessReportEventArgs
{
    private readonly int _exitCode;
    private bool _fromUser;

    public WorkerProcessExitedEventArgs(int exitCode, bool fromUser)
    {
        _exitCode = exitCode;
        SetFromUserValue(fromUser);
    }

    public int ExitCode
        => _exitCode;

    public bool FromUser
        => _fromUser;

    /// <summary>
    /// Internal so only this assembly can change FromUser after construction; the constructor sets
    /// it through here too.
    /// </summary>
    internal void SetFromUserValue(bool value)
    {
        _fromUser = value;
    }
}

public abstract class WorkerProcessReportEventArgs : EventArgs
{
    protected WorkerProcessReportEventArgs()
    {
    }
}

public sealed class WorkerProcessRestartEventArgs : WorkerProcessReportEventArgs
{
    public WorkerProcessRestartEventArgs()
    {
    }
}

public sealed class WorkerProcessStartedEventArgs : WorkerProcessReportEventArgs
{
    private readonly int _pid;

    public WorkerProcessStartedEventArgs(int pID)
    {
        _pid = pID;
    }

    public int PID
    {
        get => _pid;
    }
}
