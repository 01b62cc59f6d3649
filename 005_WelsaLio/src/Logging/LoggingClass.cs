using System;

namespace WelsaLio.Logging;

/// <summary>
/// Represents the information of one logging class (or, a logging "scope" with a name)
/// </summary>
public abstract class LoggingClass : IDisposable
{
    private bool _disposed;
    private readonly string _name;
    /// <summary>
    /// Starts false. Only derived types can change it, through the protected setter.
    /// </summary>
    private bool _enabled;

    /// <summary>
    /// Creates one <see cref="LoggingClass"/> instance with given name.
    /// </summary>
    /// <param name="name">
    /// Specify the class name of the instance.
    /// </param>
    protected LoggingClass(string name)
    {
        _name = name ?? throw new ArgumentNullException(nameof(name));
    }

    /// <summary>
    /// The name of this <see cref="LoggingClass"/> instance
    /// </summary>
    /// <remarks>
    /// This property does NOT return null value.
    /// </remarks>
    public string Name => _name;

    /// <summary>
    /// Gets a value indicating whether the whole class logs should be logged by <see cref="ClassAwareLogger"/>
    /// </summary>
    public bool Enabled { get => _enabled; protected set => _enabled = value; }

    /// <summary>
    /// Marks this instance as disposed.
    /// </summary>
    /// <param name="disposing">Indicates whether the call comes from <see cref="Dispose()"/>.</param>
    protected virtual void Dispose(bool disposing)
    {
        // Only records that disposal happened, so calling it again changes nothing.
        if (!_disposed)
        {
            _disposed = true;
        }
    }

    /// <inheritdoc/>
    public void Dispose()
    {
        Dispose(true);
        // Suppresses finalization even though this type declares no finalizer, which covers
        // derived types that add one.
        GC.SuppressFinalize(this);
    }
}
