/*
 * Contracts for cursor-style iteration: state that is advanced, read and reset, a typed and
 * flushable cursor, and sources that hand them out.
 */
using System.Runtime.CompilerServices;

internal interface IFlushable
{
    void Flush();
}

internal interface IStateHolder
{
    bool Advance();

    object GetCurrent();

    void Reset();
}

internal interface ICursorSourceBase
{
    IStateHolder GetCursor();
}

internal interface ICursor<T> : IStateHolder, IFlushable
{
    /// <summary>
    /// Hides the untyped GetCurrent with a typed one.
    /// </summary>
    [SpecialName]
    new T GetCurrent();
}

internal interface ICursorSource<T> : ICursorSourceBase
{
    ICursor<T> GetEnumerator();
}
