/*
 * Maps each value of enum T to a display name, seeded with its declared names; With overrides a
 * name and returns the cache for chaining, and the indexer falls back to ToString for values that
 * have no entry.
 */
namespace WelsaLio.Enums;

public class EnumNamesCache<T>
    where T : System.Enum
{
    public EnumNamesCache()
    {
        var values = (T[])Enum.GetValues(_enumType);
        var names = Enum.GetNames(_enumType);
        _names = new Dictionary<T, string>(names.Length);

        for (var i = 0; i < values.Length; i++)
        {
            // When two names share one value, the later name overwrites the earlier one.
            _names[values[i]] = names[i];
        }
    }

    public EnumNamesCache<T> With(T field, string beautyName)
    {
        _names[field] = beautyName;
        return this;
    }
    private readonly Dictionary<T, string> _names;

    public string this[T index]
    {
        get => this._names.TryGetValue(index, out string? value) ? value : index.ToString();
    }
    private readonly Type _enumType = typeof(T);
}
