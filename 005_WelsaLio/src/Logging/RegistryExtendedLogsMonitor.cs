/*
 * Keeps a list of enabled log class names in step with a multi-string registry value and tells
 * subscribers when the list changes. The constructor reads the value once synchronously. After
 * that, a one-shot timer reads it again every 60 seconds and re-arms itself after each pass. A
 * changed list is published with a volatile write, and ConfigurationChanged is raised on the
 * polling thread. IsClassEnabled reads the current list without locking. One process-wide instance
 * can be created through InitializeGlobalApplication and fetched through Application.
 */
using System;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading;
using WelsaLio.Registry;
using SR = System.Resources;

namespace WelsaLio.Logging
{
    /// <summary>
    /// 가상 레지스트리 필터를 지원하는 로그의 옵션을 로드하고 파일 시스템 모니터를 초기화합니다.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public sealed class RegistryExtendedLogsMonitor : IDisposable
    {
        private readonly string m_registryApplicationName;
        private readonly Timer m_threadTimer;
        private readonly TimerCallback m_threadTimerCallback;
        /// <summary>
        /// This is null until a read succeeds. It is only ever replaced as a whole array, so
        /// readers see either the old list or the new one.
        /// </summary>
        private string[]? m_classFilters;
        private EventHandler? m_configurationChanged;
        private static RegistryExtendedLogsMonitor? s_application;
        private readonly TimeSpan m_polllingDelay = TimeSpan.FromSeconds(60);

        /// <summary>
        /// <see cref="RegistryExtendedLogsMonitor"/> 인스턴스를 초기화합니다.
        /// </summary>
        /// <param name="registryApplicationName">추출할 레지스트리의 애플리케이션 이름</param>
        public RegistryExtendedLogsMonitor(string registryApplicationName)
        {
            m_registryApplicationName = registryApplicationName;
            m_threadTimerCallback = HandleTimerThread;
            // The timer is created stopped (-1 means infinite), so the first read below runs
            // before any timer callback can.
            m_threadTimer = new Timer(m_threadTimerCallback, null, TimeSpan.FromMilliseconds(-1), TimeSpan.FromMilliseconds(-1));
            // This synchronous first read fills m_classFilters before the constructor returns, and
            // its finally block arms the timer.
            HandleTimerThread(null);
        }

        /// <summary>
        /// 구성 변경 이벤트
        /// </summary>
        public event EventHandler? ConfigurationChanged
        {
            add
            {
                // Lock-free subscribe: it combines the handler into a new delegate and retries if
                // another thread replaced the field between the read and the compare-exchange.
                EventHandler original = m_configurationChanged;
                EventHandler comparand;
                do
                {
                    comparand = original;
                    var newUpdateDelegate = (EventHandler)Delegate.Combine(comparand, value);
                    original = Interlocked.CompareExchange(ref m_configurationChanged, newUpdateDelegate, comparand);
                }
                while (!ReferenceEquals(original, comparand));
            }
            remove
            {
                EventHandler original = m_configurationChanged;
                EventHandler comparand;
                do
                {
                    comparand = original;
                    var newUpdateDelegate = (EventHandler)Delegate.Remove(comparand, value);
                    original = Interlocked.CompareExchange(ref m_configurationChanged, newUpdateDelegate, comparand);
                }
                while (!ReferenceEquals(original, comparand));
            }
        }

        private void ReinitializeTimer()
        {
            try
            {
                // A finite due time with an infinite period makes each run one-shot, so runs never
                // overlap. ObjectDisposedException is ignored in case the timer is disposed while
                // a run is in progress.
                m_threadTimer.Change(m_polllingDelay, TimeSpan.FromMilliseconds(-1));
            }
            catch (ObjectDisposedException) { }
        }

        private void HandleTimerThread(object? _)
        {
            try
            {
                // The value name is the literal text m_classFilters. If it cannot be read, the
                // current filters stay unchanged and the next poll is still scheduled.
                if (!WeldarixRegistry.Software.TryGetStrings(m_registryApplicationName, $"{nameof(m_classFilters)}", out string[]? change)) // REG_MULTI_SZ이어야 합니다
                    return;
                bool isDirty = ValidateClassFilters(change);
                if (isDirty)
                {
                    Volatile.Write(ref m_classFilters, change);
                    m_configurationChanged?.Invoke(this, EventArgs.Empty);
                }
            }
            finally
            {
                ReinitializeTimer();
            }
        }

        private bool ValidateClassFilters(string[]? newValue)
        {
            if (newValue is null && m_classFilters is null)
                return false;
            else if (newValue is null && m_classFilters is not null ||
                newValue is not null && m_classFilters is null)
                return true;

            // Order matters but case does not: ["Net","Db"] compared with ["net","db"] is
            // unchanged, while ["Db","Net"] counts as a change.
            bool isDirty = !newValue!.SequenceEqual(m_classFilters!, StringComparer.OrdinalIgnoreCase);
            return isDirty;
        }

        /// <summary>
        /// 지정한 로그 <paramref name="logClass"/>의 활성화 여부를 판단합니다.
        /// </summary>
        /// <param name="logClass">로그 클래스</param>
        /// <returns></returns>
        /// <exception cref="ArgumentException"><paramref name="logClass"/>가 <see langword="null"/>이거나 공백입니다.</exception>
        public bool IsClassEnabled(string logClass)
        {
            if (string.IsNullOrWhiteSpace(logClass))
                throw new ArgumentException(nameof(logClass));
            string[]? filter = Volatile.Read(in m_classFilters);
            // With no filters loaded, every class reports disabled; matching ignores case.
            return filter is not null && filter.Contains(logClass, StringComparer.OrdinalIgnoreCase);
        }

        public void Dispose()
        {
            m_threadTimer.Dispose();
        }

        /// <summary>
        /// 글로벌 구성 <see cref="RegistryExtendedLogsMonitor"/> 인스턴스를 초기화합니다.
        /// </summary>
        /// <param name="name">레지스트리 이름</param>
        public static void InitializeGlobalApplication(string name)
        {
            if (s_application is not null)
                throw new InvalidOperationException(SR.ExceptionResources.MonitorAppAlreadyCreated);
            s_application = new RegistryExtendedLogsMonitor(name);
        }

        /// <summary>
        /// 글로벌 구성 <see cref="RegistryExtendedLogsMonitor"/> 인스턴스를 가져옵니다.
        /// </summary>
        public static RegistryExtendedLogsMonitor Application => s_application ?? throw new InvalidOperationException(SR.ExceptionResources.MonitorAppNotCreated);
    }
}
