/*
 * Partially applies a three-argument Func by fixing its first argument, which yields a
 * two-argument Func.
 */
namespace WelsaLio.Extensions;

public static class DelegateExtensions
{
    private static Func<T1, T2, TR> BindInstance<TInstance, T1, T2, TR>(this Func<TInstance, T1, T2, TR> func, TInstance instance)
    {
        return delegate (T1 first, T2 second)
        {
            return func(instance, first, second);
        };
    }
}
