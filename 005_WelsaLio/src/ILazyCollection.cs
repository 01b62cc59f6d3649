/// <summary>
/// A collection hands out an untyped or a typed enumerator whose MoveNext, Current and Reset are
/// methods; the typed Current hides the object-returning one, and Dispose comes from a separate
/// interface.
/// </summary>
internal interface ILazyCollection
{
    ILazyCollectionEnumerator GetUntypedEnumerator();
}
internal interface ILazyCollectionEnumerable<TImpl> : ILazyCollection
{
    ILazyCollectionEnumerator<TImpl> GetEnumerator();
}
internal interface ILazyCollectionEnumerator<TImpl> : ILazyCollectionEnumerator, ILazyCollectionDisposable
{
    [System.Runtime.CompilerServices.SpecialName]
    new TImpl Current();
}
internal interface ILazyCollectionDisposable
{
    void Dispose();
}
internal interface ILazyCollectionEnumerator
{
    bool MoveNext();
    object Current();
    void Reset();
}
