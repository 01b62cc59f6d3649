/*
 * Sends periodic UDP heartbeat messages that describe this process to a watchdog endpoint, along
 * with queued command messages and exit notices. A caller sets the naming properties, calls _Open
 * with a CItem holding the enabled flag, interval and endpoint, and then calls _Run repeatedly.
 * Each _Run decides whether a heartbeat is due, builds and sends it, and then sends at most one
 * queued command. _Send only appends to a lock-protected queue, so all actual sending happens
 * inside _Run or _Perform_SendExit. Per-device state lives in a private CState: the active item,
 * the label, a stopwatch that times the interval, and the exit-pending flags.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace WelsaLio._WatchDog
{
    public class CDevice : IDisposable
    {
        /// <summary>
        /// Set after the first Dispose call so that Cleanup runs at most once, however many times
        /// Dispose is called.
        /// </summary>
        private bool _bDisposed;

        private string _sApplicationName = string.Empty;

        private string _sSuffix = string.Empty;

        private string _sCommandLine = string.Empty;

        private string _sChannelName = string.Empty;

        private string _sApplicationToRun = string.Empty;

        /// <summary>
        /// A one-shot request. The next enabled _Run sends an exit message and clears it, and the
        /// idle branch of _Run also clears it.
        /// </summary>
        private bool _bSendExit;

        /// <summary>
        /// _Run does nothing unless this is Open. _Open sets it and _Close resets it.
        /// </summary>
        private EnumStatus _eStatus = EnumStatus.None;

        /// <summary>
        /// Read and written only through the synchronized GetSend and SetSend accessors.
        /// </summary>
        private _Udp.CSend _mSend;

        private CState _State = new CState();

        private object _QueueLock = new object();

        /// <summary>
        /// FIFO of fully formatted command messages. _Send appends to the end and _Run removes
        /// index 0, one message per call, always under _QueueLock.
        /// </summary>
        private List<string> _Queue = new List<string>();

        public CDevice()
        {
            
        }

        /// <summary>
        /// The disposing argument is not consulted, so cleanup is the same whichever way this is
        /// reached.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_bDisposed)
            {
                Cleanup();
            }

            _bDisposed = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        public string _ApplicationName
        {
            get => _sApplicationName;
            set => _sApplicationName = value;
        }

        public string _Suffix
        {
            get => _sSuffix;
            set => _sSuffix = value;
        }

        public string _CommandLine
        {
            get => _sCommandLine;
            set => _sCommandLine = value;
        }

        public string _ChannelName
        {
            get => _sChannelName;
            set => _sChannelName = value;
        }

        /// <summary>
        /// Clearing a non-empty label while Open saves the old label for a final exit message. For
        /// example, with the label "A", setting it to "" stores PendingExitLabel "A" and raises
        /// bExitPending. The next idle _Run then sends the exit message naming "A".
        /// </summary>
        public string _Label
        {
            get => _State.Label;
            set
            {
                EnumStatus status = _Status;
                if (status == EnumStatus.Open &&
                    string.IsNullOrEmpty(value) &&
                    !string.IsNullOrEmpty(_State.Label))
                {
                    _State.PendingExitLabel = _State.Label;
                    _State.bExitPending = true;
                }

                _State.Label = value;
            }
        }

        public bool _SendExit
        {
            get => _bSendExit;
            set => _bSendExit = value;
        }

        public EnumStatus _Status
        {
            get => _eStatus;
            set => _eStatus = value;
        }

        public string _ApplicationToRun
        {
            get => _sApplicationToRun;
            set => _sApplicationToRun = value;
        }

        /// <summary>
        /// Synchronized locks on the instance, so reads and writes of the sender reference are
        /// serialized against each other.
        /// </summary>
        [MethodImpl(MethodImplOptions.Synchronized)]
        private _Udp.CSend GetSend() =>
            _mSend;

        [MethodImpl(MethodImplOptions.Synchronized)]
        private void SetSend(_Udp.CSend value) =>
            _mSend = value;

        /// <summary>
        /// Sets the status to None first so that _Run stops acting, then disposes the sender. Any
        /// exception from disposal is swallowed.
        /// </summary>
        private void Cleanup()
        {
            _Close();
            try
            {
                GetSend().Dispose();
            }
            catch (Exception)
            {
            }
        }

        public void _Open(CItem Item)
        {
            // The outgoing item is marked disabled before it is replaced. The raised bExitPending
            // is consumed by the next idle _Run.
            if (_State.Item.bEnabled && !Item.bEnabled)
            {
                _State.Item.bEnabled = false;
                _State.bExitPending = true;
            }

            // The item is stored by reference, so later changes the caller makes to that object
            // affect this device. Use _Clone to pass an independent copy.
            _State.Item = Item;
            _Status = EnumStatus.Open;
        }

        public void _Close() =>
            _Status = EnumStatus.None;

        /// <summary>
        /// sValueWD, when not empty, is trimmed and appended inside the heartbeat's value field.
        /// Nothing happens unless the status is Open.
        /// </summary>
        public void _Run(string sValueWD)
        {
            EnumStatus status = _Status;
            if (status == EnumStatus.Open)
            {
                // Idle case: an interval of zero or less, a disabled item, or an empty label stops
                // heartbeats. For example, Interval 0 never sends any.
                if (_State.Item.Interval <= 0 || !_State.Item.bEnabled ||
                    string.IsNullOrEmpty(_Label))
                {
                    // The stopwatch running means the device was active. Resetting it below makes
                    // this cleanup run once per transition to idle.
                    if (_State.Timer.IsRunning)
                    {
                        if (_State.bExitPending)
                        {
                            _State.bExitPending = false;
                            if (string.IsNullOrEmpty(_State.Label) &&
                                !string.IsNullOrEmpty(_State.PendingExitLabel))
                            {
                                // The label is restored temporarily because _Perform_SendExit
                                // reads _Label. Both values are then cleared so the exit message
                                // goes out only once.
                                _State.Label = _State.PendingExitLabel;
                                _Perform_SendExit();
                                _State.Label = string.Empty;
                                _State.PendingExitLabel = string.Empty;
                            }
                        }

                        _Udp.CSend.EnumIpStatus ipStatus = GetSend()._Status;
                        // While a send is still in progress, the disconnect is skipped and the
                        // timer keeps running, so the disconnect is retried on a later call.
                        if (ipStatus != _Udp.CSend.EnumIpStatus.SendInProgress)
                        {
                            try
                            {
                                GetSend()._Disconnect();
                            }
                            catch (Exception)
                            {
                            }

                            _State.Timer.Reset();
                        }
                    }

                    // Drops any exit request made while idle so that it does not fire later, when
                    // the device becomes active again.
                    _SendExit = false;
                }
                else
                {
                    String sValue;
                    // An explicit exit request is sent before the heartbeat check. Restarting the
                    // timer makes the next heartbeat wait a full interval.
                    if (_SendExit)
                    {
                        _SendExit = false;
                        if (!string.IsNullOrEmpty(_Label))
                        {
                            _Perform_SendExit();
                        }

                        _State.Timer.Restart();
                    }

                    // The first heartbeat is immediate because the stopwatch is not yet running.
                    // With Interval 2000, calls at 0 ms, 1500 ms and 2100 ms send, skip and send,
                    // and each send restarts the timer.
                    if (!_State.Timer.IsRunning ||
                        _State.Timer.ElapsedMilliseconds >= _State.Item.Interval)
                    {
                        // Without an application name nothing is sent, but the timer is still
                        // restarted below.
                        if (!string.IsNullOrEmpty(_Label) &&
                            !string.IsNullOrEmpty(_ApplicationName))
                        {
                            // Each field is a prefix string plus its value, wrapped by
                            // _DoubleQuoteEnclose, and the fields are joined by the same separator
                            // string. The command line field appears only when one is set.
                            String sDateTime =
                                $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907394)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907435)}{_ApplicationName}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907474)}{Environment.MachineName}")}";
                            if (!string.IsNullOrEmpty(_CommandLine))
                            {
                                sDateTime +=
                                    $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907518)}{_CommandLine}")}";
                            }

                            // The identity joins the application name, an optional suffix and the
                            // machine name with one connector string, so devices with different
                            // suffixes on the same machine stay distinct.
                            String sApplicationName;
                            if (string.IsNullOrEmpty(_Suffix))
                            {
                                sApplicationName = $@"{_ApplicationName}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{Environment.MachineName}";
                            }
                            else
                            {
                                sApplicationName = $@"{_ApplicationName}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{_Suffix}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{Environment.MachineName}";
                            }

                            sDateTime +=
                                $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907502)}{sApplicationName}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907491)}{_ChannelName}")}";
                            sDateTime +=
                                $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907287)}{_Label}")}";
                            if (!string.IsNullOrEmpty(_ApplicationToRun))
                            {
                                sDateTime +=
                                    $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907269)}{_ApplicationToRun}")}";
                            }

                            // The value field nests the product version, the process id and the
                            // optional trimmed sValueWD inside one quoted field.
                            sValue = $@"{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907316)}{Application.ProductVersion.ToString()}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907304)}{Process.GetCurrentProcess().Id.ToString()}";
                            if (!string.IsNullOrEmpty(sValueWD))
                            {
                                sValue += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{sValueWD.Trim()}";
                            }

                            sDateTime += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907359)}{sValue}")}";
                            SendData(sDateTime);
                        }

                        _State.Timer.Restart();
                    }

                    // The queue is drained only while the item is enabled and the sender is not
                    // mid-send. One message per call means queued commands go out at the rate _Run
                    // is called, and they accumulate while the device is disabled.
                    if (_State.Item.bEnabled)
                    {
                        _Udp.CSend.EnumIpStatus ipStatus = GetSend()._Status;
                        if (ipStatus != _Udp.CSend.EnumIpStatus.SendInProgress)
                        {
                            sValue = string.Empty;
                            lock (_QueueLock)
                            {
                                if (_Queue.Count > 0)
                                {
                                    sValue = _Queue[0];
                                    _Queue.RemoveAt(0);
                                }
                            }

                            if (!string.IsNullOrEmpty(sValue))
                            {
                                SendData(sValue);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Builds the same header as a heartbeat, without the command line and value fields, and
        /// appends Command unquoted. Nothing is queued when the application name is empty. The
        /// queue has no size limit.
        /// </summary>
        public void _Send(String Command)
        {
            if (!string.IsNullOrEmpty(_ApplicationName))
            {

                string sData = $@"{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907435)}{_ApplicationName}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907474)}{Environment.MachineName}")}";
                string sApplicationName;
                if (string.IsNullOrEmpty(_Suffix))
                {
                    sApplicationName = $@"{_ApplicationName}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{Environment.MachineName}";
                }
                else
                {
                    sApplicationName =
                        $@"{_ApplicationName}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{_Suffix}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128903832)}{Environment.MachineName}";
                }

                sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907502)}{sApplicationName}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907491)}{_ChannelName}")}";
                sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907287)}{_Label}")}";
                if (!string.IsNullOrEmpty(_ApplicationToRun))
                {
                    sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907269)}{_ApplicationToRun}")}";
                }
                sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{Command}";

                lock (_QueueLock)
                {
                    _Queue.Add(sData);
                }
            }
        }


        /// <summary>
        /// Sends immediately instead of queuing, with only the application, machine, channel and
        /// label fields. It uses the current _Label, so an empty label is sent as empty.
        /// </summary>
        public void _Perform_SendExit()
        {
            if (!string.IsNullOrEmpty(_ApplicationName))
            {
                string sData = $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907341)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907435)}{_ApplicationName}")}{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907474)}{Environment.MachineName}")}";

                sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907491)}{_ChannelName}")}";
                sData += $@"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128896252)}{_String.modString._DoubleQuoteEnclose($"{dje_zWKFPEFT3KXN6CT5BNVVCHZ5CHKSEKJHW4A_ejd.dje_zCR3SSN5U_ejd(1128907287)}{_Label}")}";

                SendData(sData);
            }
        }

        /// <summary>
        /// Reconnects whenever the sender is attached to an endpoint other than the item's address
        /// and port. Any exception is swallowed, so a failed message is silently dropped.
        /// </summary>
        private void SendData(String sData)
        {
            try
            {
                _Udp.CSend.EnumIpStatus ipStatus = GetSend()._Status;
                if (ipStatus != _Udp.CSend.EnumIpStatus.None)
                {
                    if (GetSend()._Remote.Port != _State.Item.Ip.Port ||
                        String.Compare(GetSend()._Remote.Address,
                            _State.Item.Ip.Address) != 0)
                    {
                        GetSend()._Disconnect();
                    }
                }

                // The status is read again because the disconnect above may have returned it to
                // None.
                if (GetSend()._Status == _Udp.CSend.EnumIpStatus.None)
                {
                    GetSend()._Connect(_State.Item.Ip.Address, _State.Item.Ip.Port, false);
                }

                GetSend()._Send(sData);
            }
            catch (Exception)
            {
            }
        }


        public enum EnumStatus
        {
            None,
            Open
        }

        /// <summary>
        /// Mutable per-device state that is shared across _Open, _Run and the _Label setter without
        /// locking. Only the queue is guarded.
        /// </summary>
        private sealed class CState
        {
            public CItem Item = new CItem();

            public string Label = string.Empty;

            public string PendingExitLabel = string.Empty;

            public bool bReserved;

            /// <summary>
            /// Raised when an exit notice may be owed. Cleared by the first idle _Run that finds
            /// the timer running.
            /// </summary>
            public bool bExitPending;

            /// <summary>
            /// Times the heartbeat interval. Whether it is running also marks whether the device
            /// was active.
            /// </summary>
            public Stopwatch Timer = new Stopwatch();
        }

        /// <summary>
        /// Watchdog settings for one device: the enabled flag, the heartbeat interval, the endpoint
        /// and a text value.
        /// </summary>
        public class CItem
        {
            public bool bEnabled;

            /// <summary>
            /// Compared against ElapsedMilliseconds, so this is in milliseconds. The default of
            /// 2000 means a heartbeat every two seconds.
            /// </summary>
            public int Interval = 2000;

            public CItemIp Ip = new CItemIp();

            public string String = string.Empty;

            /// <summary>
            /// Also copies the endpoint into a new CItemIp, so the clone shares no mutable objects
            /// with the original.
            /// </summary>
            public CItem _Clone()
            {
                CItem item = new CItem();
                item.bEnabled = bEnabled;
                item.Ip.Address = Ip.Address;
                item.Ip.Port = Ip.Port;
                item.Interval = Interval;
                item.String = String;
                return item;
            }

            /// <summary>
            /// All five fields must match, with strings compared ordinally, so address text that
            /// differs only in case counts as different. value must not be null.
            /// </summary>
            public bool _IsSame(CItem value)
            {
                if (string.Compare(String, value.String, StringComparison.Ordinal) != 0 ||
                    bEnabled != value.bEnabled ||
                    Interval != value.Interval ||
                    Ip.Port != value.Ip.Port ||
                    string.Compare(Ip.Address, value.Ip.Address, StringComparison.Ordinal) != 0)
                {
                    return false;
                }

                return true;
            }
        }

        public class CItemIp
        {
            public string Address = string.Empty;

            public int Port;

            public CItemIp _Clone()
            {
                CItemIp ip = new CItemIp();
                ip.Address = Address;
                ip.Port = Port;
                return ip;
            }

            /// <summary>
            /// Matches only when both the address, compared ordinally, and the port are equal.
            /// </summary>
            public bool _IsSame(CItemIp value)
            {
                if (string.Compare(Address, value.Address, StringComparison.Ordinal) != 0 ||
                    Port != value.Port)
                {
                    return false;
                }

                return true;
            }
        }
    }
}
