/*
 * Turns an endpoint into an IPEndPoint, resolving DNS host names to their first IPv4 address and
 * caching each host's outcome, success or failure, in a shared dictionary. Resolve returns an
 * IPEndPoint unchanged and sends a DnsEndPoint host through GetOrAdd, whose factory ResolveHost
 * catches every error into a ResolveResult instead of throwing. A one-shot timer clears the whole
 * cache after CacheLifetime and re-arms itself, so a cached failure keeps being rethrown until the
 * next clear.
 */
namespace WelsaLio.Dns;

using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;

public static class DnsResolverCache
{
    private static void OnCacheExpired(object state)
    {
        try
        {
            Cache.Clear();
            // The timer's period is -1, so it fires only once per Change; re-arming here is what
            // makes the cache clear roughly every minute rather than just once.
            ExpiryTimer.Change(CacheLifetime, TimeSpan.FromMilliseconds(-1));
        }
        catch (ObjectDisposedException)
        {
            // ignored
        }
        catch (Exception)
        {
            // ignored
        }
    }

    public static IPEndPoint Resolve(EndPoint ep)
    {
        if (ep == null) throw new ArgumentNullException(nameof(ep));

        if (ep is IPEndPoint realEp) return realEp;

        if (ep is DnsEndPoint dnsEp)
        {
            // Under concurrent first calls for one host, GetOrAdd may run ResolveHost more than
            // once, but only one result is stored and returned to all callers.
            var addressResolveTask = Cache.GetOrAdd(dnsEp.Host, ResolveHostFunc);

            if (addressResolveTask.GetException() != null)
            {
                // The same stored exception object is rethrown on every call for this host until
                // the cache is cleared.
                throw addressResolveTask.GetException();
            }

            return new IPEndPoint(addressResolveTask.GetAddress(), dnsEp.Port);
        }

        throw new ArgumentException("Unsupported endpoint type", nameof(ep));
    }

    private static DnsResolverCache.ResolveResult ResolveHost(string host)
    {
        try
        {
            var hostEntry = Dns.GetHostEntry(host);

            foreach (var ipAddress in hostEntry.AddressList)
            {
                if (ipAddress.AddressFamily == AddressFamily.InterNetwork)
                {
                    return new DnsResolverCache.ResolveResult(ipAddress);
                }
            }

            // Reached when the lookup succeeds but returns no IPv4 address; the catch below turns
            // this into a cached failure as well.
            throw new Exception("Unsupported address family: " + host);
        }
        catch (Exception ex)
        {
            return new DnsResolverCache.ResolveResult(ex);
        }
    }
    private readonly struct ResolveResult
    {
        public ResolveResult(IPAddress address)
        {
            this = default(ResolveResult);
            _address = address;
        }
        private readonly IPAddress _address;

        public ResolveResult(Exception exception)
        {
            this = default(ResolveResult);
            _exception = exception;
        }
        private readonly Exception _exception;
        public IPAddress GetAddress()
        {
            return this._address;
        }

        public Exception GetException()
        {
            return this._exception;
        }
    }
    /// <summary>
    /// Host keys compare case-insensitively under the current culture, so "Example.com" and
    /// "example.com" share one entry.
    /// </summary>
    private static readonly ConcurrentDictionary<string, DnsResolverCache.ResolveResult> Cache = new ConcurrentDictionary<string, DnsResolverCache.ResolveResult>(StringComparer.CurrentCultureIgnoreCase);

    private static readonly TimeSpan CacheLifetime = TimeSpan.FromMinutes(1);

    /// <summary>
    /// Due after CacheLifetime with period -1, meaning a single firing that OnCacheExpired renews.
    /// </summary>
    private static readonly Timer ExpiryTimer = new Timer(OnCacheExpired, null, DnsResolverCache.CacheLifetime, TimeSpan.FromMilliseconds(-1));

    /// <summary>
    /// Holding the method group in a field lets every GetOrAdd call reuse this one delegate
    /// instance.
    /// </summary>
    private static readonly Func<string, DnsResolverCache.ResolveResult> ResolveHostFunc = ResolveHost;
}
