/*
 * Keeps a set of named log providers for one application and gives each of them one shared
 * configuration. On Windows, a timer rereads that configuration every ten seconds from a registry
 * subkey named after the application. Each provider is created by reflection and is immediately
 * pushed the current configuration through a forced update. Methods that change the provider set
 * or the base settings first stop the timer and wait for any running tick. They then apply the
 * change, run one tick synchronously and restart the timer. An interlocked flag keeps ticks from
 * overlapping.
 */
using Microsoft.Win32;

using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;

using WelsaLio.Logging.Providers;

namespace WelsaLio.Logging
{
    public class Application : IDisposable
    {
        /// <summary>
        /// Milliseconds, used as both the first delay and the period, so a tick runs every 10 s.
        /// </summary>
        private const int RegistryReadInterval = 10000;
        /// <summary>
        /// Dictionary key for the default provider; AddProvider hands that provider an empty name
        /// instead.
        /// </summary>
        private const string DefaultLogProviderName = "<Default>";
        /// <summary>
        /// Each queued item makes one later tick push the configuration even when it is unchanged;
        /// the values themselves are ignored.
        /// </summary>
        private readonly ConcurrentQueue<int> _forcedUpdates = new ConcurrentQueue<int>();
        /// <summary>
        /// Names compare case-insensitively, so "Db" and "db" count as duplicates in CreateProvider
        /// and Add.
        /// </summary>
        private readonly Dictionary<string, AbstractLogProvider> _subProviders = new Dictionary<string, AbstractLogProvider>(StringComparer.OrdinalIgnoreCase);
        private Timer _configReloadTimer;
        /// <summary>
        /// 0 when idle, 1 while a tick is reading; switched only through Interlocked.
        /// </summary>
        private int _isConfigurationUpdating;

        /// <summary>
        /// Builder values, replaced by SetDefaultPath/SetDefaultSuffix; registry values override
        /// path and level on top of these.
        /// </summary>
        private ProviderConfiguration _baseConfiguration;
        /// <summary>
        /// The configuration last pushed to providers, compared on each tick to skip needless
        /// updates.
        /// </summary>
        private ProviderConfiguration _lastConfiguration = ProviderConfiguration.Default;

        internal Application(string name, ProviderConfiguration configuration)
        {
            Name = name;
            _baseConfiguration = configuration;
        }

        private ILogger AddProvider<T>(string name) where T : AbstractLogProvider
        {
            // With an empty name, AppendFileProvider adds no provider subfolder to its path.
            string innerName = (name == DefaultLogProviderName) ? "" : name;
            // T needs a public constructor taking one string, or CreateInstance throws.
            var provider = (T)Activator.CreateInstance(typeof(T), new object[] { innerName });

            _subProviders.Add(name, provider);
            // Queue a forced update before the synchronous tick so the new provider is configured
            // even if nothing changed.
            _forcedUpdates.Enqueue(1);
            ReloadConfigTick(null);

            return provider;
        }
        private void CreateTimer()
        {
            _configReloadTimer = new Timer(ReloadConfigTick, null, RegistryReadInterval, RegistryReadInterval);
        }
        private void DisposeManaged()
        {
            // The timer is stopped first so no tick walks _subProviders while they are disposed or
            // cleared.
            WaitAndDisposeTimer();

            foreach (var i in _subProviders)
            {
                i.Value.Dispose();
            }
            _subProviders.Clear();
        }
        private void ReadLoggingConfigurationFromRegistry()
        {
            var oldConfig = _baseConfiguration;
            // Off Windows, or when the subkey is missing, the base configuration is used
            // unchanged.
            var newConfig = oldConfig;
            if (OperatingSystem.IsWindows())
            {
                using (RegistryKey registryBase = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry64))
                using (RegistryKey registryKey = registryBase.OpenSubKey(@"SOFTWARE\WeldaRix\" + Name))
                {
                    if (registryKey != null)
                    {
                        // Only level and path come from the registry; suffix and year flag are
                        // kept from the base.
                        newConfig = ProviderConfiguration.FromRegistry(registryKey, oldConfig);
                    }
                }
            }

            // The dequeue runs first: a pending forced update always pushes, and it consumes
            // exactly one queued item.
            if (_forcedUpdates.TryDequeue(out int _) || (!newConfig.Equals(_lastConfiguration)))
            {
                _lastConfiguration = newConfig;
                foreach (var i in _subProviders)
                {
                    i.Value.SetConfiguration(newConfig);
                }
            }
        }

        private void ReloadConfigTick(object state)
        {
            // A tick that finds another one running returns at once; it is not retried until the
            // next period.
            if (Interlocked.CompareExchange(ref _isConfigurationUpdating, 1, 0) == 1)
            {
                return;
            }

            try
            {
                ReadLoggingConfigurationFromRegistry();
            }
            catch (Exception ex)
            {
                // Read failures only go to Trace; the flag below is still reset.
                Trace.WriteLine(ex.ToString());
            }

            Interlocked.Exchange(ref _isConfigurationUpdating, 0);
        }
        private void WaitAndDisposeTimer()
        {
            if (_configReloadTimer == null)
            {
                return;
            }

            using (ManualResetEvent evt = new ManualResetEvent(false))
            {
                // Timer.Dispose(WaitHandle) signals once all running callbacks finish, so no tick
                // can run after WaitOne returns.
                _configReloadTimer.Dispose(evt);
                evt.WaitOne();
            }

            // Nulling lets a later call return early instead of disposing twice.
            _configReloadTimer = null;
        }

        internal void Prepare<T>() where T : AbstractLogProvider
        {
            // Called once by the builder; the default provider is configured before the timer
            // starts.
            Default = AddProvider<T>(DefaultLogProviderName);
            CreateTimer();
        }

        public ILogger CreateProvider<T>(string name) where T : AbstractLogProvider
        {
            // The duplicate check comes before stopping the timer, so a rejected call leaves
            // polling running.
            if (_subProviders.ContainsKey(name))
            {
                throw new InvalidOperationException("Provider already available");
            }

            WaitAndDisposeTimer();
            ILogger provider = AddProvider<T>(name);
            CreateTimer();

            return provider;
        }
        public void SetDefaultPath(string path)
        {
            WaitAndDisposeTimer();
            var oldConfig = _baseConfiguration;
            // Only the path changes; a registry LogPath value still overrides it on each tick.
            _baseConfiguration = ProviderConfiguration.FromValues(path, oldConfig.LogLevel, oldConfig.EnableYearInPath, oldConfig.Suffix);
            _forcedUpdates.Enqueue(1);
            ReloadConfigTick(null);
            CreateTimer();
        }
        public string Name { get; }
        public ILogger Default { get; private set; }
        public void SetDefaultSuffix(string suffix)
        {
            WaitAndDisposeTimer();
            var oldConfig = _baseConfiguration;
            // Only the suffix changes; level, path and year flag are carried over.
            _baseConfiguration = ProviderConfiguration.FromValues(oldConfig.LogPath, oldConfig.LogLevel, oldConfig.EnableYearInPath, suffix);
            _forcedUpdates.Enqueue(1);
            ReloadConfigTick(null);
            CreateTimer();
        }

        #region IDisposable Support
        private bool disposedValue = false;
        /// <summary>
        /// Runs the cleanup once; later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    DisposeManaged();
                }

                disposedValue = true;
            }
        }
        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
    }
}
