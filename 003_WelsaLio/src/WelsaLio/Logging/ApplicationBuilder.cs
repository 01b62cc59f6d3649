/*
 * Collects an application name and default log settings. Build turns them into an Application and
 * prepares its default provider of type T, which also starts configuration polling.
 */
using System;
using WelsaLio.Logging.Providers;

namespace WelsaLio.Logging
{
    public class ApplicationBuilder
    {
        private string _logPath;
        private LoggingLevel _logLevel;
        public ApplicationBuilder(string name)
        {
            // An empty name is rejected as well, with the same exception type.
            if (String.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException(nameof(name));
            }

            Name = name;
        }
        public Application Build<T>() where T : AbstractLogProvider
        {
            // Properties left unset give a null path and suffix, level None (0) and no year
            // folder.
            var configuration = ProviderConfiguration.FromValues(this.LogPath, this.LogLevel, this.AppendYear, this.Suffix);

            var app = new Application(Name, configuration);
            app.Prepare<T>();
            return app;
        }
        public string Name { get; }
        public string LogPath
        {
            get => _logPath;
            set => _logPath = value;
        }
        public LoggingLevel LogLevel
        {
            get => _logLevel;
            set => _logLevel = value;
        }
        public bool AppendYear
        {
            get; set;
        }
        public string Suffix { get; set; }
    }
}
