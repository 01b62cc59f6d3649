/*
 * Exposes one fixed handle value, -3, under the name MessageOnly.
 */
using System;

namespace WelsaLio.WinApi.Constants;
public static class Handles
{
    public static readonly IntPtr MessageOnly = new(-3);
}
