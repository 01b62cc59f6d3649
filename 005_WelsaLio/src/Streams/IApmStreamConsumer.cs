namespace WelsaLio.Streams;

/// <summary>
/// Reads a stream to its end with the Begin/End pattern and gives a result.
/// </summary>
public interface IApmStreamConsumer<T>
{
    /// <summary>
    /// The byte count the stream should give, when known.
    /// </summary>
    long? ExpectedConsumedBytes { get; set; }

    IAsyncResult BeginConsume(Stream stream, AsyncCallback callback, object state);

    T EndConsume(IAsyncResult ar);
}
