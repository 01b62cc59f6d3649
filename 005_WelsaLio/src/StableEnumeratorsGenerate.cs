/*
 * DatabaseEnumeratorBase declares a lease flag plus Initialize, Reset and Dispose.
 * EmptyDatabaseEnumerator is one shared instance that reports no lease and ignores Initialize.
 */
using System;

internal abstract class DatabaseEnumeratorBase
{
    public abstract bool IsLeaseAcquired { get; }

    public abstract void Reset();

    public abstract void Dispose();

    public abstract void Initialize(uint startIndex);
}

internal sealed class EmptyDatabaseEnumerator : DatabaseEnumeratorBase
{
    private EmptyDatabaseEnumerator() { }
    
    private static readonly EmptyDatabaseEnumerator SharedFalseInstance = new EmptyDatabaseEnumerator();

    public override bool IsLeaseAcquired { get => false; }
    
    public override void Initialize(uint startIndex) { }

    /// <summary>
    /// Reset and Dispose both throw NotSupportedException, so holders of the shared instance must
    /// not call them.
    /// </summary>
    public override void Dispose()
    {
        throw new NotSupportedException();
    }
    
    public override void Reset() 
    {
        throw new NotSupportedException();
    }
    
    public static EmptyDatabaseEnumerator GetInstance()
    {
        return SharedFalseInstance;
    }
}
