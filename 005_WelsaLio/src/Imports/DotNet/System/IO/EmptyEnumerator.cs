/*
 * Holds a single shared enumerator with no rows, reached through Instance. MoveNext reports false
 * at once and Update ignores its row count. Reset and Dispose throw NotSupportedException, so code
 * holding the shared instance must neither reset nor dispose it. The file also declares internal
 * enumerator and enumerable interfaces.
 */
using System.Runtime.CompilerServices;
using WelsaLio.Simd;

// ReSharper disable once CheckNamespace
namespace WelsaLio.Imports.DotNet.System.IO;

internal sealed class EmptyEnumerator : RowEnumerator
{
    private EmptyEnumerator()
    {
    }

    [SpecialName]
    public override bool MoveNext()
    {
        return false;
    }

    public override void Update(uint rowCount)
    {
    }

    public override void Reset()
    {
        throw new NotSupportedException();
    }

    public override void Dispose()
    {
        throw new NotSupportedException();
    }

    public static EmptyEnumerator Instance() =>
        sInstance;

    private static readonly EmptyEnumerator sInstance = new EmptyEnumerator();
} // EmptyEnumerator

internal interface IDisposer
{
    void Dispose();
}

internal interface IEnumerator
{
    bool MoveNext();
    object Current {get;}
    void Reset();
}

internal interface IEnumerator<T> : IEnumerator, IDisposer
{
    new T Current {get;}
}

internal interface ISelfEnumerable
{
    IEnumerator GetBaseEnumerator();
}

internal interface IEnumerable<T> : ISelfEnumerable
{
    IEnumerator<T> GetEnumerator();
}
