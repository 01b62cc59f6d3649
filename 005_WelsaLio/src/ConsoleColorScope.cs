/*
 * Sets console colors on construction and resets them on Dispose, so a using block scopes colored
 * output.
 */
namespace WelsaLio;

public readonly ref struct ConsoleColorScope
{
	public ConsoleColorScope(ConsoleColor foreground)
		: this(foreground, Console.BackgroundColor)
	{
	}

	public ConsoleColorScope(ConsoleColor foreground, ConsoleColor background)
	{
		Console.ForegroundColor = foreground;
		Console.BackgroundColor = background;
	}

	/// <summary>
	/// Resets to console defaults, not to the colors in effect before construction.
	/// </summary>
	public void Dispose() => Console.ResetColor();
}
