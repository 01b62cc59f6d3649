/*
 * Mirrors the window placement record for GetWindowPlacement. Call Initialize before use so the
 * length field holds the struct's marshaled size.
 */
using WelsaLio.WinApi.Enums;
using System.Drawing;
using System.Runtime.InteropServices;

namespace WelsaLio.WinApi.Structs;

public struct WindowPlacement
{
    uint _length;
    public WindowPlacementFlags Flags;
    public ShowWindowOption ShowCmd;
    public Point MinPosition;
    public Point MaxPosition;
    public Rect NormalPosition;
    public Rect Device;
    public void Initialize() => _length = (uint)Marshal.SizeOf<WindowPlacement>();
}
