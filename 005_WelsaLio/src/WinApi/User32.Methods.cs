/*
 * Declares P/Invoke bindings into User32.dll for window enumeration, placement, styles, messaging,
 * display configuration and hooks, plus the callback delegates they take. Every binding except
 * QueryDisplayConfig sets SetLastError, so callers can throw Win32Exception after a failing
 * result, as Window.Parent and WinEventHook do. GetWindowPlacement wraps a private native call so
 * the struct's length is set first. The hook installers return safe handle types instead of raw
 * handles.
 */
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.SafeHandles;
using WelsaLio.WinApi.Structs;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Text;

namespace WelsaLio.WinApi;

public static class User32
{
    [DllImport("User32.dll", EntryPoint = "BringWindowToTop", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern bool BringWindowToTop(nint window);

    /// <summary>
    /// Returns a Win32 error code, 0 on success, rather than a BOOL. The header's type and size
    /// fields tell the API which request packet it heads and what to fill.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "DisplayConfigGetDeviceInfo", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern int DisplayConfigGetDeviceInfo(ref DisplayConfigDeviceInfoHeader requestPacket);

    /// <summary>
    /// Calls winProc once per top-level window until it returns false, forwarding lParam unchanged.
    /// The delegate must stay reachable for the whole call.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "EnumWindows", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool EnumWindows(EnumWindowsProc winProc, nint lParam);

    /// <summary>
    /// Calls lpfnEnum once per monitor that intersects the clipped area, passing dwData through as
    /// the callback's data argument.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "EnumDisplayMonitors", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool EnumDisplayMonitors(nint hdc, in Rect lprcClip, MonitorEnumProc lpfnEnum, nuint dwData);

    [DllImport("User32.dll", EntryPoint = "GetAncestor", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint GetAncestor(nint window, AncestorType flags);

    [DllImport("User32.dll", EntryPoint = "GetDesktopWindow", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint GetDesktopWindow();

    /// <summary>
    /// The caller must set the MonitorInfo size field before the call, because the API reads it to
    /// decide how much to fill.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "GetMonitorInfoW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool GetMonitorInfo(nint hMonitor, ref MonitorInfo lpmi);

    /// <summary>
    /// bufferLength counts characters. The result is the number of characters copied without the
    /// terminator, or 0 on failure.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "GetClassNameW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern int GetClassName(nint window, StringBuilder buffer, int bufferLength);

    /// <summary>
    /// Returns the creating thread id and writes the process id to processId.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "GetWindowThreadProcessId", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern int GetWindowThreadProcessId(nint window, out int processId);

    /// <summary>
    /// A stored value of 0 is also a valid result, so only the last error tells a failure apart
    /// from a zero.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "GetWindowLongW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern int GetWindowLong(nint window, WindowInfoIndex index);

    [DllImport("User32.dll", EntryPoint = "GetWindowRect", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool GetWindowRect(nint window, out Rect rect);

    [DllImport("User32.dll", EntryPoint = "GetWindowPlacement", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    private static extern bool GetWindowPlacementCore(nint handle, ref WindowPlacement placement);

    /// <summary>
    /// Zeroes the struct and sets its length to the marshaled size before the native call, because
    /// the API expects the length to be filled in on input.
    /// </summary>
    public static bool GetWindowPlacement(nint handle, out WindowPlacement placement)
    {
        placement = default;
        placement.Initialize();
        return GetWindowPlacementCore(handle, ref placement);
    }

    [DllImport("User32.dll", EntryPoint = "GetParent", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint GetParent(nint window);

    /// <summary>
    /// Gives the element counts needed to size the arrays passed to QueryDisplayConfig. It returns
    /// a Win32 error code, with 0 meaning success.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "GetDisplayConfigBufferSizes", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern int GetDisplayConfigBufferSizes(QueryDisplayConfigFlags flags, out int numPathArrayElements, out int numModeInfoArrayElements);

    [DllImport("User32.dll", EntryPoint = "IsWindowVisible", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool IsWindowVisible(nint window);

    [DllImport("User32.dll", EntryPoint = "IsWindow", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool IsWindow(nint window);

    [DllImport("User32.dll", EntryPoint = "IsChild", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool IsChild(nint parent, nint window);

    /// <summary>
    /// A nonzero result means the message was queued. lParam is marshaled as a pointer to a UTF-16
    /// string.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "PostMessageW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint PostMessage(nint window, uint message, nint wParam, [MarshalAs(UnmanagedType.LPWStr)] string lParam);

    /// <summary>
    /// pathArray and modeInfoArray are the first elements of arrays sized from
    /// GetDisplayConfigBufferSizes. On return, the count arguments hold how many entries were
    /// written. The result is the error code itself.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "QueryDisplayConfig", ExactSpelling = true, CharSet = CharSet.Unicode)]
    public static extern int QueryDisplayConfig(
        QueryDisplayConfigFlags flags,
        ref int numPathArrayElements,
        ref DisplayConfigPathInfo pathArray,
        ref int numModeInfoArrayElements,
        ref DisplayConfigModeInfo modeInfoArray,
        ref DisplayConfigTopology currentTopologyId);

    /// <summary>
    /// A nonzero result means success, with the window's reply in resultPtr. The timeout is in
    /// milliseconds.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SendMessageTimeoutW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint SendMessageTimeout(
        nint window,
        uint message,
        nint wParam,
        nint lParam,
        SendMessageTimeoutFlags flags,
        uint timeout,
        out nint resultPtr);

    /// <summary>
    /// In this overload the target window writes into lParam, so the builder's capacity must cover
    /// the longest reply expected.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SendMessageTimeoutW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint SendMessageTimeout(
        nint window,
        uint message,
        nint wParam,
        StringBuilder lParam,
        SendMessageTimeoutFlags flags,
        uint timeout,
        out nint resultPtr);

    [DllImport("User32.dll", EntryPoint = "SendMessageW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint SendMessage(nint window, uint message, nint wParam, [MarshalAs(UnmanagedType.LPWStr)] string lParam);

    /// <summary>
    /// The Window.Style setter writes through this and ignores the result.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SetWindowLongW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern long SetWindowLong(nint window, WindowInfoIndex index, int data);

    /// <summary>
    /// Window.Parent treats false as failure and throws Win32Exception.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SetParent", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetParent(nint window, nint parent);

    /// <summary>
    /// insertAfter is the window to place this one behind in z-order. The flags can make the call
    /// keep the current position, size or z-order.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SetWindowPos", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool SetWindowPos(
        nint window,
        nint insertAfter,
        int x, int y,
        int width, int heigth,
        WindowPosFlags flags);

    /// <summary>
    /// pfnhook must stay reachable for as long as the hook is installed, or the native side would
    /// call a collected delegate.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SetWindowsHookExW", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern WindowHookSafeHandle SetWindowsHookEx(HookType hookid, HookProc pfnhook, nint hinst, int threadid);

    [DllImport("User32.dll", EntryPoint = "ShowWindow", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool ShowWindow(nint window, ShowWindowOption option);

    [DllImport("User32.dll", EntryPoint = "ShowWindowAsync", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool ShowWindowAsync(nint window, ShowWindowOption option);

    /// <summary>
    /// The system ignores the first argument. The result should be returned from the hook
    /// procedure.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "CallNextHookEx", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern nint CallNextHookEx(nint ignored, int nCode, nint wParam, nint lParam);

    /// <summary>
    /// Marks the hook removal call as fit for constrained execution regions, where safe handles
    /// release native resources.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "UnhookWindowsHookEx", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool UnhookWindowsHookEx(nint hook);

    [DllImport("User32.dll", EntryPoint = "UnhookWinEvent", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    [ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
    [return: MarshalAs(UnmanagedType.Bool)]
    public static extern bool UnhookWinEvent(nint hook);

    /// <summary>
    /// A pid or tid of 0 hooks every process or thread. hmodWinEventProc can be zero when the hook
    /// runs out of context.
    /// </summary>
    [DllImport("User32.dll", EntryPoint = "SetWinEventHook", ExactSpelling = true, CharSet = CharSet.Unicode, SetLastError = true)]
    public static extern WinEventHookSafeHandle SetWinEventHook(
        Event eventMin,
        Event eventMax,
        nint hmodWinEventProc,
        WinEventProc proc,
        int pid,
        int tid,
        SetWinEventHookFlags flags);

    /// <summary>
    /// Return true to continue enumeration and false to stop it.
    /// </summary>
    public delegate bool EnumWindowsProc(nint handle, nint lParam);

    /// <summary>
    /// Return true to continue with the next monitor.
    /// </summary>
    public delegate bool MonitorEnumProc(nint hMonitor, nint hdc, in Rect rect, nuint data);

    /// <summary>
    /// Size of the buffer, in characters, used to read a window class name.
    /// </summary>
    public const int MaxWindowClassNameLength = 256;
}
