/*
 * Wraps a window handle with its class name, read once at construction, and its title, loaded
 * lazily through GetTitle. Style reads and writes the window's style bits live, and setting Parent
 * reparents the window or throws Win32Exception.
 */
using WelsaLio.WinApi.Enums;
using WelsaLio.WinApi.Structs;

namespace WelsaLio.WinApi;

public readonly partial struct Window
{
    readonly nint _handle;
    readonly string _className;
    readonly Lazy<string> _title;

	public Window(nint handle) : this()
	{
        _handle = handle;

		_title = new Lazy<string>(GetTitle);

		// Get the class name and store it since class names never change.
		var classNameSb = new System.Text.StringBuilder(User32.MaxWindowClassNameLength);
		int classNameLength = User32.GetClassName(_handle, classNameSb, User32.MaxWindowClassNameLength);
		// GetClassName returns 0 on failure, which leaves _className null.
		if (classNameLength > 0)
		{
			classNameSb.Length = classNameLength;
			_className = classNameSb.ToString();
		}
	}

	public nint Parent
	{
		set
		{
			if (!User32.SetParent(_handle, value))
				throw new System.ComponentModel.Win32Exception();
		}
	}

    public nint Handle => _handle;

	public string ClassName => _className;

	public WindowStyle Style
	{
		get => (WindowStyle)User32.GetWindowLong(_handle, WindowInfoIndex.Style);
		set => User32.SetWindowLong(_handle, WindowInfoIndex.Style, (int)value);
	}

	public string Title => _title.Value;
}
