namespace WelsaLio.Streams;

/// <summary>
/// Reads a stream to its end on the calling thread and gives a result.
/// </summary>
public interface ISynchronousStreamConsumer<T>
{
    T Consume(Stream stream);
}
