/*
 * Wraps a worker process so callers can start it, hear when it starts and exits, and bound how
 * long a kill may take. Process.Exited sets the result of a TaskCompletionSource to the exit code.
 * A continuation on that task raises WorkerExited with the code, or with int.MinValue if the task
 * faulted. Kill arms a 60-second thread-pool wait on the task, and a timeout faults it. The file
 * also holds a sequential interop struct that copies share strings into unmanaged Unicode memory,
 * a shared boxed true, and a compiled getter for a non-public bool property of Lazy<T>.
 */
using System;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.InteropServices;
using WelsaLio.External;
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.Structs;

#nullable enable annotations
internal sealed class WorkerProcessWatcher : System.IDisposable
{
    private readonly System.Diagnostics.Process process;

    private readonly System.Action<System.Threading.Tasks.Task<int>> exitContinuation;

    /// <summary>
    /// Stays null until Kill runs; Kill then treats a non-null value as proof that the timeout is
    /// already armed.
    /// </summary>
    private System.Threading.RegisteredWaitHandle registeredWait;

    private readonly System.Threading.WaitOrTimerCallback waitCallback;

    private event EventHandler startedHandlers;

    private event EventHandler<WorkerProcessExitedEventArgs> workerExitedHandlers;

    public event EventHandler<WorkerProcessExitedEventArgs> WorkerExited
    {
        add
        {
            // Locking the instance serializes subscribe and unsubscribe calls for this event.
            lock (this)
            {
                workerExitedHandlers += value;
            }
        }
        remove
        {
            lock (this)
            {
                workerExitedHandlers -= value;
            }
        }
    }

    public event EventHandler Started
    {
        add
        {
            lock (this)
            {
                startedHandlers += value;
            }
        }
        remove
        {
            lock (this)
            {
                startedHandlers -= value;
            }
        }
    }

    public WorkerProcessWatcher(System.Diagnostics.Process workerProcess)
    {
        waitCallback = OnWaitCompleted;
        exitContinuation = OnExitCompleted;
        process = workerProcess;
        // Exited is only raised when this is true; without it exitCompletion can only end through
        // the kill timeout.
        process.EnableRaisingEvents = true;
        process.Exited += OnProcessExited;
    }

    private void OnWaitCompleted(object state, bool timedOut)
    {
        if (timedOut)
        {
            // TrySet is used because Exited may already have set a result; whichever completes the
            // task first wins and the other call is ignored.
            exitCompletion.TrySetException(new System.TimeoutException());
        }

        // The null check covers a callback that runs before RegisterWaitForSingleObject has
        // returned its handle, such as when the task has already completed.
        registeredWait?.Unregister(null);
    }

    private void OnExitCompleted(System.Threading.Tasks.Task<int> exitCodeTask)
    {
        if (exitCodeTask.IsFaulted)
        {
            // A fault comes from the kill timeout, so int.MinValue stands in for the exit code
            // that was never read.
            workerExitedHandlers?.Invoke(this, new WorkerProcessExitedEventArgs(int.MinValue, Canceled: false));
        }
        else
        {
            workerExitedHandlers?.Invoke(this, new WorkerProcessExitedEventArgs(exitCodeTask.Result, Canceled: false));
        }
    }

    private void OnProcessExited(object sender, System.EventArgs e)
    {
        exitCompletion.TrySetResult(GetProcess().ExitCode);
    }

    private void RegisterExitTimeout()
    {
        // A Task's IAsyncResult wait handle is signaled when the task completes, so the callback
        // fires on exit or after 60000 ms with timedOut set.
        registeredWait = System.Threading.ThreadPool.RegisterWaitForSingleObject(((System.IAsyncResult)exitCompletion.Task).AsyncWaitHandle, waitCallback, null, 60000, executeOnlyOnce: true);
    }

    private readonly System.Threading.Tasks.TaskCompletionSource<int> exitCompletion = new System.Threading.Tasks.TaskCompletionSource<int>();

    private System.Threading.Tasks.Task exitTask;

    public void Start()
    {
        process.Start();
        startedHandlers?.Invoke(this, System.EventArgs.Empty);
        // ExitTask stays null until Start runs; the continuation runs on the thread pool and
        // raises WorkerExited after exitCompletion completes.
        ExitTask = exitCompletion.Task.ContinueWith(exitContinuation, System.Threading.Tasks.TaskScheduler.Default);
    }

    public void CloseMainWindow()
    {
        process.CloseMainWindow();
    }

    public void Kill()
    {
        // A second Kill throws because registeredWait is never cleared.
        if (registeredWait != null)
        {
            throw new System.InvalidOperationException(LogTextResources.GetString(309859081));
        }

        process.Kill();
        RegisterExitTimeout();
    }

    public System.Diagnostics.Process GetProcess()
    {
        return process;
    }

    public System.Threading.Tasks.Task ExitTask
    {
        get
        {
            return exitTask;
        }
        private set
        {
            exitTask = value;
        }
    }

    public void Dispose()
    {
        process.Dispose();
    }
}
/// <summary>
/// Field order and sequential layout define the marshalled memory layout, so reordering fields
/// changes what native code reads.
/// </summary>
[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
internal readonly ref struct ShareInfo502Native
{
    private readonly System.IntPtr netName;

    private readonly NetworkShareType shareType;

    private readonly System.IntPtr remark;

    private readonly AccessPermissions permissions;

    private readonly int maxUses;

    private readonly int currentUses;

    private readonly System.IntPtr path;

    private readonly System.IntPtr password;

    private readonly int reserved;

    private readonly System.IntPtr securityDescriptor;

    public ShareInfo502Native(in ShareInfo502 shareInfo)
    {
        // Zeroing first leaves reserved and securityDescriptor at zero, since they are not
        // assigned below.
        this = default(ShareInfo502Native);
        netName = ToNativeString(shareInfo.NetName);
        shareType = shareInfo.ShareType;
        remark = ToNativeString(shareInfo.Remark);
        permissions = shareInfo.Permissions;
        maxUses = shareInfo.MaxUses;
        currentUses = shareInfo.CurrentUses;
        path = ToNativeString(shareInfo.Path);
        password = ToNativeString(shareInfo.Password);
    }

    private static System.IntPtr ToNativeString(string value)
    {
        // Copies the string into newly allocated unmanaged UTF-16 memory that must be released
        // with Marshal.FreeHGlobal; a null string yields IntPtr.Zero.
        return Marshal.StringToHGlobalUni(value);
    }
}
[System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
internal ref struct ShareHolder
{
    public ShareInfoData Inner;

    public void Release()
    {
    }
}
internal static class BooleanBoxes
{
    /// <summary>
    /// Boxed once so every caller gets the same object instead of a new box per call.
    /// </summary>
    private static readonly object trueBox = true;

    public static object GetTrue()
    {
        return trueBox;
    }
}
internal static class LazyStateAccessor<T>
{
    private static readonly Func<Lazy<T>, bool> propertyGetter;

    static LazyStateAccessor()
    {
        Type type = typeof(Lazy<T>);
        PropertyInfo property = type.GetProperty(LogTextResources.GetString(309858033), BindingFlags.Instance | BindingFlags.NonPublic);
        ParameterExpression parameterExpression = Expression.Parameter(type);
        // The getter is compiled into a delegate once per closed T in the static constructor, so
        // later reads avoid reflection invocation.
        MethodCallExpression body = Expression.Call(parameterExpression, property.GetGetMethod(nonPublic: true));
        Expression<Func<Lazy<T>, bool>> expression = Expression.Lambda<Func<Lazy<T>, bool>>(body, parameterExpression);
        LazyStateAccessor<T>.propertyGetter = expression.Compile();
    }

    internal static Func<Lazy<T>, bool> GetPropertyGetter()
    {
        return LazyStateAccessor<T>.propertyGetter;
    }
}
