/*
 * An immutable set of provider settings, made only through FromValues, FromRegistry or Default and
 * compared by value. Application compares successive instances to decide whether providers need
 * updating.
 */
using System;

using Microsoft.Win32;

namespace WelsaLio.Logging
{
    internal class ProviderConfiguration
    {
        private ProviderConfiguration() { }
        internal bool EnableYearInPath { get; private set; }
        internal LoggingLevel LogLevel { get; private set; }
        internal string LogPath { get; private set; }
        internal string Suffix { get; private set; }
        /// <summary>
        /// Value equality over all four fields; strings compare ordinally, and null equals only
        /// null.
        /// </summary>
        public bool Equals(ProviderConfiguration configuration)
        {
            return configuration != null &&
                EnableYearInPath == configuration.EnableYearInPath &&
                LogLevel == configuration.LogLevel &&
                LogPath == configuration.LogPath &&
                Suffix == configuration.Suffix;
        }
        public override bool Equals(Object obj)
        {
            var config = obj as ProviderConfiguration;
            return config != null && Equals(config);
        }
        public static ProviderConfiguration FromValues(string logPath, LoggingLevel level, bool enableYear, string suffix)
        {
            return new ProviderConfiguration()
            {
                LogPath = logPath,
                LogLevel = level,
                EnableYearInPath = enableYear,
                Suffix = suffix,
            };
        }
        public static ProviderConfiguration FromRegistry(RegistryKey registryKey, ProviderConfiguration defaultValues)
        {
            // The current level is passed as an int, so the registry default takes the same shape
            // as a stored DWORD.
            int defVal = (int)defaultValues.LogLevel;
            object oldDbg = registryKey.GetValue("Debug", defVal);
            object base_path = registryKey.GetValue("LogPath", defaultValues.LogPath);
            registryKey.GetValue("ForceFolderVerify", 0);

            LoggingLevel dbg = LoggingLevel.None;
            string basePath = "";

            // Only an int (REG_DWORD) is used; any other type, such as the string "4", gives None
            // rather than the default.
            if (oldDbg is int)
            {
                // No range check: stored 9 compares above Verbose and so enables every level.
                dbg = (LoggingLevel)oldDbg;
            }
            // A non-string value, or a null default with the value absent, gives "", which makes
            // AppendFileProvider discard output.
            if (base_path is string)
            {
                basePath = (string)base_path;
            }

            return new ProviderConfiguration()
            {
                LogLevel = dbg,
                LogPath = basePath,
                Suffix = defaultValues.Suffix,
                EnableYearInPath = defaultValues.EnableYearInPath,
            };
        }

        /// <summary>
        /// Empty path and level None: nothing passes the level check and nothing is written.
        /// </summary>
        public static ProviderConfiguration Default { get; } =
            FromValues("", LoggingLevel.None, false, "");
    }
}
