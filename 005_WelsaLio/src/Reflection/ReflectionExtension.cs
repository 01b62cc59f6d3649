/*
 * Extension that tells whether a Lazy<T> has faulted by invoking the delegate from
 * CachedValueFaulted<T>.GetValue().
 */
using System.Linq.Expressions;

namespace WelsaLio.Reflection;

public static partial class ReflectionExtension
{
    public static bool IsValueFaulted<T>(this Lazy<T> lazy) => CachedValueFaulted<T>.GetValue().Invoke(lazy);
}
