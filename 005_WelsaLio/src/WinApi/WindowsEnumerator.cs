using System.Collections;
using System.ComponentModel;

namespace WelsaLio.WinApi;

/// <summary>
/// All windows are collected once in the constructor; later changes to the desktop are not seen.
/// </summary>
public sealed class WindowsEnumerator : IEnumerable<Window>, IEnumerator<Window>  
{

	public WindowsEnumerator()
	{
		// Only store pointer to the allocate EnumWindowsProc once as it's the 
		// only parameter of User32.EnumWindows that we care about that could 
		// cause additional allocation.
		_enumWindowsProc = new User32.EnumWindowsProc(EnumWindowCallback);

		// Store the result in a local list since a user might want to do 
		// something about each enumerated window via LINQ later on.
		_windows = new List<Window>();
		if (!User32.EnumWindows(_enumWindowsProc, IntPtr.Zero))
			throw new Win32Exception("Unreadable message");

		_enumerator = _windows.GetEnumerator();
	}

	readonly List<Window> _windows;
	readonly User32.EnumWindowsProc _enumWindowsProc;
	List<Window>.Enumerator _enumerator;

	bool EnumWindowCallback(nint handle, nint lParam)
	{
		// Keeps only visible windows with no parent or owner; GetParent returns zero for both.
		if (User32.GetParent(handle) == IntPtr.Zero && User32.IsWindowVisible(handle))
		{
			var window = new Window(handle);
			_windows.Add(window);
		}
		// Returning true continues the enumeration through all top-level windows.
		return true;
	}

	object System.Collections.IEnumerator.Current => Current;
	public Window Current => _enumerator.Current;

	public void Dispose() => _enumerator.Dispose();

	/// <summary>
	/// Returns this same instance, so a second enumeration continues from the current position and
	/// does not restart.
	/// </summary>
	public IEnumerator<Window> GetEnumerator() => this;

	public bool MoveNext() => _enumerator.MoveNext();

	/// <summary>
	/// Does nothing, so the collected list cannot be walked twice through this object.
	/// </summary>
	public void Reset() { }

	System.Collections.IEnumerator IEnumerable.GetEnumerator() => _enumerator;
}
