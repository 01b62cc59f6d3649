using System;
using System.Runtime.Versioning;

namespace WelsaLio.Logging
{
    /// <summary>
    /// 가상 레지스트리 필터를 지원하는 로그 인스턴스입니다.
    /// </summary>
    /// <seealso cref="RegistryExtendedLogsMonitor"/>
    [SupportedOSPlatform("windows")]
    public sealed class RegistryExtendedLogs : LoggingClass
    {
        private readonly RegistryExtendedLogsMonitor m_monitor;

        /// <summary>
        /// <see cref="RegistryExtendedLogs"/> 인스턴스를 초기화합니다.
        /// </summary>
        ///  <param name="monitor">로그 모니터 인스턴스</param>
        /// <param name="name">로그 이름</param>
        public RegistryExtendedLogs(RegistryExtendedLogsMonitor monitor, string name) : base(name)
        {
            m_monitor = monitor;
            // The current filter state is read once here. Later changes arrive through
            // ConfigurationChanged.
            SetEnabled();
            m_monitor.ConfigurationChanged += OnConfigurationChanged;
        }

        private void SetEnabled()
        {
            Enabled = m_monitor.IsClassEnabled(Name);
        }

        private void OnConfigurationChanged(object? sender, EventArgs e)
        {
            // Raised from the monitor's timer callback, so Enabled can change on another thread
            // while logging runs.
            SetEnabled();
        }

        /// <inheritdoc />
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            // Unsubscribing matters because the monitor's handler list keeps this instance
            // reachable.
            if (disposing)
                m_monitor.ConfigurationChanged -= OnConfigurationChanged;
        }
    }
}
