/*
 * Base for classes that write Windows performance counters under one category, where each object
 * gets its own counter instance name. The constructor builds that name once, and subclasses then
 * call TryCreatePerformanceCounter for each counter and implement Dispose.
 */
using System.Diagnostics;

namespace WelsaLio.PerformanceCounters;

public abstract class BaseWelsaLioPerformanceCounters : IDisposable
{
    private readonly string category;
    private readonly string instanceName;

    protected BaseWelsaLioPerformanceCounters(string category, ref long childProgressiveId)
    {
        this.category     =  category;
        var process       = Process.GetCurrentProcess();
        // Interlocked.Increment gives each constructor that shares childProgressiveId its own
        // suffix, even when called concurrently; for example, two objects in process 1234 get
        // app_1234_1 and app_1234_2.
        instanceName      =  process.ProcessName + "_" + process.Id + "_" + Interlocked.Increment(ref childProgressiveId);
    }

    protected PerformanceCounter TryCreatePerformanceCounter(string counterName)
    {
        try
        {
            var perfCounter = new PerformanceCounter();
            perfCounter.CategoryName              = category;
            perfCounter.CounterName               = counterName;
            perfCounter.InstanceName              = instanceName;
            perfCounter.ReadOnly                  = false;
            perfCounter.InstanceLifetime          = PerformanceCounterInstanceLifetime.Process;
            perfCounter.RawValue                  = 0;

            return perfCounter;
        }
        catch (Exception)
        {
        }

        // Any exception during setup is swallowed, so callers must expect null instead of a
        // counter.
        return null;
    }

    public abstract void Dispose();
}
