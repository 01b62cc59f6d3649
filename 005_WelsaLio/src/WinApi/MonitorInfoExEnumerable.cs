/*
 * Lets foreach walk the display monitors as MonitorInfoEx values. The first MoveNext fills a list
 * by calling EnumDisplayMonitors with a static callback, passing the list as a GCHandle turned
 * into the callback's data value. The callback recovers the list and appends each monitor's info,
 * and later calls step a span over it.
 */
using WelsaLio.Extensions;
using WelsaLio.WinApi.Structs;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace WelsaLio.WinApi;

public readonly struct MonitorInfoExEnumerable
{
    public MonitorInfoExEnumerator GetEnumerator() => new();

    public ref struct MonitorInfoExEnumerator
    {
        readonly int index;
        List<MonitorInfoEx>? list;
        Span<MonitorInfoEx>.Enumerator enumerator;
        /// <summary>
        /// Kept in a static field so the delegate stays reachable while native code calls it.
        /// </summary>
        static readonly User32.MonitorEnumProc enumMonitorProc = new(EnumMonitorCallback);
        [MethodImpl(MethodImplOptions.AggressiveOptimization | MethodImplOptions.AggressiveInlining)]
        private void EnumerateMonitors()
        {
            GCHandle gCHandle = GCHandle.Alloc(list, GCHandleType.Normal);
            try
            {
                nuint dwData = (nuint)GCHandle.ToIntPtr(gCHandle);
                // A null clip rectangle and default device context ask for every monitor on the
                // desktop.
                if (!User32.EnumDisplayMonitors(default, in Unsafe.NullRef<Rect>(), enumMonitorProc, dwData))
                {
                    var error = Marshal.GetLastWin32Error();
                    // A false result with last error zero is not raised.
                    if (error != 0)
                        throw new Win32Exception();
                }
            }
            finally { gCHandle.Free(); }


        }
        public bool MoveNext()
        {
            if (list == null)
            {
                list = new List<MonitorInfoEx>();
                EnumerateMonitors();
                enumerator = list.AsSpan().GetEnumerator();
            }
            return enumerator.MoveNext();
        }
        public void Dispose()
        {
        }
        [MethodImpl(MethodImplOptions.AggressiveOptimization | MethodImplOptions.AggressiveInlining)]
        static unsafe bool EnumMonitorCallback(nint hMonitor, nint hdcMonitor, in Rect lprcMonitor, nuint dwData)
        {
            GCHandle gCHandle = GCHandle.FromIntPtr((nint)dwData);
            var list = (List<MonitorInfoEx>)gCHandle.Target!;
            var monitorInfo = new MonitorInfoEx();
            // cbSize tells GetMonitorInfo which structure to fill, so setting the extended size
            // asks for the extended fields.
            monitorInfo.monitorInfo.cbSize = Marshal.SizeOf<MonitorInfoEx>();
            if (!User32.GetMonitorInfo(hMonitor, ref monitorInfo.monitorInfo))
            {
                Debugger.Break();
            }
            list.Add(monitorInfo);
            // Returning true lets enumeration continue to the next monitor.
            return true;
        }
    }


}
