/*
 * Compiles, once per T, a delegate that reads a non-public bool instance property of Lazy<T>,
 * found by name.
 */
using System.Linq.Expressions;
using System.Reflection;

namespace WelsaLio.Utilities
{
    internal static class ReferencedLazy<T>
    {
        private static readonly Func<Lazy<T>, bool> _accessor;

        static ReferencedLazy()
        {
            Type lazyType = typeof(Lazy<T>);
            PropertyInfo property = lazyType.GetProperty("PROPERTY_NAME", BindingFlags.Instance | BindingFlags.NonPublic)!;
            ParameterExpression parameter = Expression.Parameter(lazyType);
            MethodCallExpression call = Expression.Call(parameter, property.GetGetMethod(true)!);
            Expression<Func<Lazy<T>, bool>> lambda = Expression.Lambda<Func<Lazy<T>, bool>>(call, parameter);
            // Compilation runs only in the static constructor, and GetAccessor hands back that
            // same delegate on every call.
            _accessor = lambda.Compile();
        }

        internal static Func<Lazy<T>, bool> GetAccessor()
        {
            return _accessor;
        }
    }
}
