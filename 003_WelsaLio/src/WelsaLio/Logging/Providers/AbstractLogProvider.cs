/*
 * Base class for logger backends. Each ILogger method maps to a level; messages above the
 * configured level are dropped, and the rest go with the configuration to the abstract
 * OnLogAvailable. The configuration starts as Default, where level None blocks everything, until
 * Application pushes one through SetConfiguration. Dispose resets it to Default before calling
 * OnDispose, so later calls log nothing.
 */
using System;
using System.Globalization;

namespace WelsaLio.Logging.Providers
{
    public abstract class AbstractLogProvider : ILogger, IDisposable
    {
        /// <summary>
        /// Upper-case level names indexed by enum value, e.g. index 3 gives "INFO".
        /// </summary>
        protected static readonly string[] s_logLevesNames = GetLogLevelsNames();
        protected abstract void OnDispose();
        internal abstract void OnLogAvailable(LoggingLevel logLevel, string str, ProviderConfiguration configuration);

        private ProviderConfiguration Configuration { get; set; } = ProviderConfiguration.Default;
        protected AbstractLogProvider(string name)
        {
            Name = name;
        }

        private static string[] GetLogLevelsNames()
        {
            string[] paramNames = Enum.GetNames(typeof(LoggingLevel));
            for (int i = 0; i < paramNames.Length; i++)
            {
                paramNames[i] = paramNames[i].ToUpper(CultureInfo.InvariantCulture);
            }

            return paramNames;
        }
        private void LogInternal(LoggingLevel logLevel, string str)
        {
            // This snapshot is what OnLogAvailable receives.
            var configuration = Configuration;
            // With Info (3) configured, Debug (4) is dropped and Warn (2) passes.
            if (logLevel > Configuration.LogLevel)
            {
                return;
            }

            OnLogAvailable(logLevel, str, configuration);
        }
        internal bool IsLogLevelEnabled(LoggingLevel logLevel)
        {
            return logLevel <= this.Configuration.LogLevel;
        }

        internal virtual void SetConfiguration(ProviderConfiguration configuration)
        {
            Configuration = configuration;
        }

        #region ILogger methods interface
        internal string Name { get; }
        public void Debug(string str)
        {
            LogInternal(LoggingLevel.Debug, str);
        }
        public void Error(Exception ex, string str)
        {
            // The exception text follows on a new line, in square brackets.
            LogInternal(LoggingLevel.Error, str + "\n[" + ex.ToString() + "]");
        }
        public void Error(string str)
        {
            LogInternal(LoggingLevel.Error, str);
        }
        public void Info(string str)
        {
            LogInternal(LoggingLevel.Info, str);

        }
        public void Verbose(string str)
        {
            LogInternal(LoggingLevel.Verbose, str);
        }
        public void Warn(string str)
        {
            LogInternal(LoggingLevel.Warn, str);
        }

        public bool IsVerboseEnabled()
        {
            return IsLogLevelEnabled(LoggingLevel.Verbose);
        }
        public bool IsDebugEnabled()
        {
            return IsLogLevelEnabled(LoggingLevel.Debug);
        }
        #endregion
        #region IDisposable support
        public void Dispose()
        {
            // Resetting to level None first makes any call arriving during or after disposal a
            // no-op.
            Configuration = ProviderConfiguration.Default;
            OnDispose();
        }
        #endregion
    }
}
