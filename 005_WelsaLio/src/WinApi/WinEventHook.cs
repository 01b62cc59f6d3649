/*
 * Installs an out-of-context WinEvent hook for a range of events, filtered by process and thread
 * id, and removes it on Dispose. The callback is kept in a field so it stays reachable while
 * native code can call it. A failed install throws Win32Exception with the last error.
 */
using WelsaLio.Extensions;
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.SafeHandles;
using System.ComponentModel;

namespace WelsaLio.WinApi;

public sealed class WinEventHook : IDisposable
{
    readonly WinEventHookSafeHandle _hookHandle;
    readonly WinEventProc _callback;
    bool _disposed;

    public WinEventHook(Event startEvent, Event endEvent, int pidFilter, int tidFilter, WinEventProc callback)
    {
        _callback = callback;
        _hookHandle = User32.SetWinEventHook(
            startEvent,
            endEvent,
            IntPtr.Zero,
            _callback,
            pidFilter,
            tidFilter,
            SetWinEventHookFlags.OUTOFCONTEXT);

        if (_hookHandle.IsInvalid)
            throw new Win32Exception();
    }

    void Dispose(bool disposing)
    {
        if (!_disposed)
        {
            if (disposing)
                _hookHandle.DisposeAndForget();

            _disposed = true;
        }

	}

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }
}
