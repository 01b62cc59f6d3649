/*
 * Builds compiled delegates for the UdpClient.Send and SendAsync overloads that take (byte[],
 * int). Each method is found by reflection once and exposed through Cache.Udp, so calls avoid
 * reflection afterwards.
 */
using System.Linq.Expressions;
using System.Net.Sockets;
using System.Reflection;

namespace WelsaLio.Reflection;

public static class Cache
{
    public static class Udp
    {
        static readonly Type ThisType = typeof(UdpClient);

        /// <summary>
        /// Fast (compiled expression) of UdpClient.Send(Byte[], Int32) method. Will survive runtime version changes.
        /// </summary>
        public static Func<UdpClient, byte[], int, int> Send => send;

        /// <summary>
        /// Fast (compiled expression) of UdpClient.SendAsync(Byte[], Int32) method. Will survive runtime version changes.
        /// </summary>
        public static Func<UdpClient, byte[], int, Task<int>> SendAsync => sendAsync;

        /// <summary>
        /// With PublicationOnly, racing threads may each run the factory, but only one result is
        /// published and exceptions are not cached. If GetMethod finds no overload, BuildDelegate
        /// throws ArgumentNullException.
        /// </summary>
        static readonly Lazy<Func<UdpClient, byte[], int, int>> cachedSend = new(() =>
        {
            var method = ThisType.GetMethod(nameof(UdpClient.Send), new[] {typeof(byte[]), typeof(int)});
            return Reflection.Cache.BuildDelegate<UdpClient, byte[], int, int>(method);
        }, LazyThreadSafetyMode.PublicationOnly);

        static readonly Lazy<Func<UdpClient, byte[], int, Task<int>>> cachedSendAsync
            = new(() =>
            {
                var method = ThisType.GetMethod(nameof(UdpClient.SendAsync), new[] {typeof(byte[]), typeof(int)});
                return Reflection.Cache.BuildDelegate<UdpClient, byte[], int, Task<int>>(method);
            }, LazyThreadSafetyMode.PublicationOnly);

        /// <summary>
        /// Static initializers run in textual order, so the Lazy fields above are already set here.
        /// Reading .Value at this point builds both delegates during type initialization, and any
        /// failure surfaces as a TypeInitializationException.
        /// </summary>
        static readonly Func<UdpClient, byte[], int, int>         send      = cachedSend.Value;
        static readonly Func<UdpClient, byte[], int, Task<int>> sendAsync = cachedSendAsync.Value;
    }

    /// <summary>
    /// Builds (instance, a1, a2) =&gt; instance.method(a1, a2) and compiles it. Expression.Call or
    /// Expression.Lambda throws if the argument types or TR do not match the method's signature.
    /// </summary>
    public static Func<TInstace, T1, T2, TR> BuildDelegate<TInstace, T1, T2, TR>(MethodInfo method)
    {
        if (method == null)
            throw new ArgumentNullException("method");


        var instanceArg = Expression.Parameter(typeof(TInstace));
        var arg1        = Expression.Parameter(typeof(T1));
        var arg2        = Expression.Parameter(typeof(T2));

        var methodCall = Expression.Call(instanceArg, method, arg1, arg2);

        var compiled = Expression.Lambda<Func<TInstace, T1, T2, TR>>(methodCall, instanceArg, arg1, arg2);
        return compiled.Compile();
    }
}
