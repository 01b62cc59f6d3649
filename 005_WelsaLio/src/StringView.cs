/*
 * Wraps a window of a string, given by start index and length, so that slicing, searching and
 * comparing can work on part of a string without making a substring. Searches run on the
 * underlying string limited to the window and return positions relative to the window start.
 * ToString copies only when the window is a strict part of the string.
 */
using System.Diagnostics.CodeAnalysis;
using System.Globalization;

namespace WelsaLio;

public readonly ref struct StringView
{
	private readonly string _value;
	private readonly int _index;
	private readonly int _length;

	/// <summary>
	/// Covers the whole string; a null value throws here on value.Length, while the implicit
	/// conversion turns null into an empty default view.
	/// </summary>
	public StringView(string value) : this(value, 0, value.Length)
	{
	}

	public StringView(string value, int index, int length)
	{
		_value = value;
		_index = index;
		_length = length;
	}

	public string Value => this._value;
	public int Index => this._index;
	public int Length => this._length;

	public bool IsEmpty => this._length <= 0;

	public StringView Slice(int start) => this.Slice(start, this.Length - start);
	/// <summary>
	/// start and length are relative to this view, and the checks keep the new window inside it:
	/// slicing a view at index 4 of length 6 with (2, 3) gives index 6, length 3.
	/// </summary>
	public StringView Slice(int start, int length)
	{
		if (start < 0)
		{
			throw new ArgumentOutOfRangeException(nameof(start));
		}
		if (start > this._length || length > this._length - start)
		{
			throw new ArgumentOutOfRangeException();
		}
		return new StringView(this._value, this.Index + start, length);
	}

	public bool SequenceEqual(StringView other)
	{
		if (this.Length != other.Length)
			return false;
		for (var i = 0; i < this.Length; ++i)
		{
			if (this[i] != other[i])
				return false;
		}
		return true;
	}

	public int LastIndexOf(string str, StringComparison comparison)
    {
        // The backward search begins at the window's last character and covers Length characters,
        // so it never matches outside the window.
        var index = this.Value.LastIndexOf(str, this.Index + this.Length -1 , this.Length, comparison);
        if (index < 0)
        {
            return -1;
        }
        return index - this.Index;
    }

	public override string ToString()
	{
        if (this._value != null && this.Length == this._value.Length)
            return this.Value;
        if (this.Length > 0)
        {
            return this.Value.Substring(this.Index, this.Length);
        }
        return string.Empty;
    }

	public bool StartsWith(string prefix, StringComparison comparison)
	{
		// True only when the first match within the window lies exactly at its start.
		return this.Value.IndexOf(prefix, this.Index, this.Length, comparison) == this.Index;
	}

	public int IndexOf(char value)
    {
        int index = this.Value.IndexOf(value, this.Index, this.Length);
        if (index < 0)
        {
            return -1;
        }
        return index - this.Index;
    }

	public int IndexOf(StringView token, StringComparison tokenComparison)
	{
		if (token.IsEmpty)
			return -1;
		if (token.Length > this.Length)
			return -1;
		// Tries every start position where the token still fits, comparing that slice with the
		// token through a CompareInfo and CompareOptions chosen from the StringComparison;
		// InvariantCulture falls to the default arm and uses no options.
		for (var subIndex = 0; subIndex < this.Length; ++subIndex)
		{
			if (this.Length - subIndex < token.Length)
				break;
			var subView = this.Slice(subIndex, token.Length);
			CompareInfo ci;
			CompareOptions co;

			switch (tokenComparison)
			{
				case StringComparison.CurrentCulture:
				case StringComparison.CurrentCultureIgnoreCase:
					co = tokenComparison == StringComparison.CurrentCultureIgnoreCase
						? CompareOptions.IgnoreCase
						: CompareOptions.None;
					ci = CultureInfo.CurrentCulture.CompareInfo;
					break;
				default:
					co = tokenComparison switch
					{
						StringComparison.InvariantCultureIgnoreCase => CompareOptions.IgnoreCase,
						StringComparison.Ordinal => CompareOptions.Ordinal,
						StringComparison.OrdinalIgnoreCase => CompareOptions.OrdinalIgnoreCase,
						_ => CompareOptions.None
					};
					ci = CultureInfo.InvariantCulture.CompareInfo;
					break;
			}

			var result = ci.Compare(subView.Value, subView.Index, subView.Length, token.Value, token.Index, token.Length, co);
			if (result == 0)
				return subIndex;
		}
		return -1;
	}

	public char this[int index]
	{
		get
		{
			if (index < 0)
				throw new ArgumentOutOfRangeException(nameof(index));
			if (index >= this._length)
				throw new ArgumentOutOfRangeException(nameof(index));
			// index is relative to the window and is mapped to the string by adding Index.
			return this._value[this.Index + index];
		}
	}

    public static implicit operator StringView(string d)
    {
        if (string.IsNullOrEmpty(d))
        {
            return default;
        }

        return new StringView(d, 0, d.Length);
    }

    public static implicit operator ReadOnlySpan<char>(StringView view)
    {
        if (view._length <= 0)
        {
            return default;
        }
        return view._value.AsSpan(view._index, view._length);
    }
}
