/*
 * Wraps a TcpClient as an event-driven client that connects on a background thread, reads
 * continuously through BeginRead and OnRead, and sends either queued text or immediate binary
 * writes. _Connect stores the target in the shared mState and starts ConnectThread, which opens
 * the socket, creates the one writer that matches _BinaryMode and arms the first read. Each OnRead
 * raises _evReceive and arms the next read until zero bytes arrive, which leads to _Disconnect.
 * Text sends go into a locked list that SendLoop drains in order on its own thread, while binary
 * sends write on the caller's thread. _Status gates both send paths and is switched to
 * SendInProgress during each write.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;
using System.IO;
using System.Text;
using System.Threading;
using System.Net;

namespace WelsaLio._TcpIp
{
    public class CSend : IDisposable
    {
        /// <summary>
        /// Only Connected lets _Send act. SendInProgress is set just around each write and goes
        /// back to Connected afterwards, whether the write succeeded or failed.
        /// </summary>
        public enum EnumIpStatus
        {
            Disconnected = 0,
            ConnectionInProgress = 1,
            Connected = 2,
            SendInProgress = 3
        }

        public enum EnumSendError
        {
            None = 0,
            Connection = 1,
            SendInProgress = 2
        }

        /// <summary>
        /// Passed to _evReceive. In binary mode vArray holds the bytes read and Value is empty; in
        /// text mode Value holds the decoded text and vArray is an empty array.
        /// </summary>
        public struct S_ReceiveData
        {
            public string Value;
            public S_Connection Sender;
            public byte[] vArray;
        }

        /// <summary>
        /// Holds all per-connection state. The caller's thread, the connect thread, the send thread
        /// and the read callbacks all use it without locking, except Queue, which is locked while
        /// items are added or removed.
        /// </summary>
        private struct S_State
        {
            public S_Connection Remote;
            public int TimeOut;
            public bool ReuseAddress;
            public int BufferSize;
            public byte[] Buffer;
            public List<string> Queue;
            public Encoding oEncoding;
            public bool IsConnected;
            public TcpClient Client;
            public AsyncCallback ReadCallback;
            public S_Connection Local;
            public StreamWriter TextOut;
            public BinaryWriter BinaryOut;
        }

        private struct S_Worker
        {
            public Thread oThread;
        }

        private S_State mState;
        private S_Worker mConnectWorker;
        private S_Worker mSendWorker;
        private bool mDisposed;

        public CSend()
        {
            mState.oEncoding = Encoding.UTF8;
            Initialize();
        }

        public CSend(Encoding oEncoding)
        {
            mState.oEncoding = oEncoding;
            Initialize();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not consulted; mDisposed makes Release run only once.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!mDisposed)
            {
                Release();
                mDisposed = true;
            }
        }

        public delegate void _evErrorEventHandler(string Key, EnumSendError Type, string Value);

        public event _evErrorEventHandler _evError;

        public delegate void _evConnectEventHandler(string Key);

        public event _evConnectEventHandler _evConnect;

        public delegate void _evDisconnectEventHandler(string Key);

        public event _evDisconnectEventHandler _evDisconnect;

        public delegate void _evReceiveEventHandler(string Key, S_ReceiveData oData);

        public event _evReceiveEventHandler _evReceive;

        public delegate void _evSendEventHandler(string Key, EnumSendStatus Status, string Value);

        public event _evSendEventHandler _evSend;

        private void Initialize()
        {
            mState.TextOut = null;
            mState.Client = null;
            mState.IsConnected = false;

            // Every event passes this key as its first argument.
            _Key = WelsaLio._Misc.modMiscellaneous._Guid_Get();

            mState.Remote.Address = string.Empty;
            mState.Remote.Port = 0;
            mState.TimeOut = 2000;
            // The buffer gets one extra byte (32768 in all), but each read asks for at most
            // BufferSize (32767) bytes.
            mState.BufferSize = 32767;
            mState.ReadCallback = new AsyncCallback(OnRead);

            try
            {
                mState.Queue = new List<string>();
                mState.Buffer = new byte[mState.BufferSize + 1];
                // Both threads are created here but not started. The send thread starts on the
                // first queued text message and the connect thread on _Connect.
                CreateSendThread();
                CreateConnectThread(false);
            }
            catch (Exception) { }
        }

        private void Release()
        {
            // _Disconnect runs first, so handlers still receive _evDisconnect during disposal,
            // even when no connection was ever made.
            _Disconnect();

            try
            {
                StopSendThread();
                StopConnectThread();
                mState.Buffer = null;
                mState.oEncoding = null;
                mState.Queue.Clear();
                mState.Queue = null;
                mState.ReadCallback = null;
            }
            catch (Exception) { }
        }

        private string mKey;

        public string _Key
        {
            get
            {
                return mKey;
            }
            set
            {
                mKey = value;
            }
        }

        private EnumIpStatus mStatus;

        public EnumIpStatus _Status
        {
            get
            {
                return mStatus;
            }
            set
            {
                mStatus = value;
            }
        }

        public S_Connection _Local
        {
            get
            {
                return mState.Local;
            }
        }

        private bool mBinaryMode;

        public bool _BinaryMode
        {
            get
            {
                return mBinaryMode;
            }
            set
            {
                mBinaryMode = value;
            }
        }

        /// <summary>
        /// A new connection is made only when none exists or the address, port or timeout differs;
        /// bReuseAddress alone does not force a reconnect. IsConnected stays false while a connect
        /// is under way, so a second call then overwrites the stored target, and
        /// CreateConnectThread leaves the running thread alone.
        /// </summary>
        public void _Connect(string Address, int Port, int TimeOut = 2000, bool bReuseAddress = false)
        {
            bool bConnect = false;

            if (!mState.IsConnected)
                bConnect = true;
            else
            {
                // string.Compare is case-sensitive here, so addresses that differ only in letter
                // case count as different and cause a reconnect.
                if (mState.Remote.Port != Port ||
                    mState.TimeOut != TimeOut ||
                    string.Compare(mState.Remote.Address, Address) != 0
                )
                {
                    bConnect = true;
                    _Disconnect();
                }
            }

            if (bConnect)
            {
                _Status = EnumIpStatus.ConnectionInProgress;

                try
                {
                    mState.Remote.Port = Port;
                    mState.Remote.Address = Address;
                    mState.TimeOut = TimeOut;
                    mState.ReuseAddress = bReuseAddress;

                    CreateConnectThread(true);
                }
                catch (Exception)
                {
                    _Disconnect();
                }
            }
        }

        private void ConnectThread()
        {
            try
            {
                // Connecting blocks until the connection is made or fails. TimeOut does not
                // bound it and is only used as SendTimeout below.
                if (mState.ReuseAddress)
                {
                    mState.Client = new TcpClient();
                    mState.Client.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                    mState.Client.Connect(mState.Remote.Address, mState.Remote.Port);
                }
                else
                    mState.Client = new TcpClient(mState.Remote.Address, mState.Remote.Port);

                // IsConnected is set as soon as the socket opens, before the options and the local
                // endpoint are read. If one of those steps throws, _Disconnect still closes the
                // client.
                mState.IsConnected = true;

                mState.Client.NoDelay = true;
                mState.Client.SendTimeout = mState.TimeOut;

                IPEndPoint oLocalEndPoint = (IPEndPoint)mState.Client.Client.LocalEndPoint;

                // A helper fills _Local's address from the local endpoint, and the port is taken
                // directly from that endpoint.
                WelsaLio._Misc.modMiscellaneous._Ip_GetIPv4(oLocalEndPoint, ref mState.Local.Address);

                mState.Local.Port = oLocalEndPoint.Port;

                // _evConnect is raised while _Status is still ConnectionInProgress and before any
                // writer exists, so a _Send made from the handler is ignored.
                _evConnect?.Invoke(_Key);

                _Status = EnumIpStatus.Connected;
            }
            catch (Exception V)
            {
                // On failure the error is reported first. _Disconnect then sets Disconnected, so
                // the block below is skipped, and raises _evDisconnect. StopConnectThread inside
                // it does not abort the current thread.
                _evError?.Invoke(_Key, EnumSendError.Connection, V.Message);
                _Disconnect();
            }

            if (_Status == EnumIpStatus.Connected)
            {
                try
                {
                    // Only one writer is created, chosen by _BinaryMode at this moment. If
                    // _BinaryMode changes while connected, sends reach a null writer and show up
                    // as _evError.
                    if (!_BinaryMode)
                        mState.TextOut = new StreamWriter(mState.Client.GetStream());
                    else
                        mState.BinaryOut = new BinaryWriter(mState.Client.GetStream());
                }
                catch (Exception) { }

                // The first read is armed only after the writer exists, and OnRead arms each later
                // one.
                mState.Client.GetStream().BeginRead(mState.Buffer, 0, mState.BufferSize, mState.ReadCallback, null);
            }
        }

        /// <summary>
        /// Runs on whichever thread completes the asynchronous read, not on the connect thread.
        /// </summary>
        private void OnRead(IAsyncResult oResult)
        {
            int nRead = 0;
            S_ReceiveData oData = new S_ReceiveData();

            try
            {
                // If EndRead throws, for example because _Disconnect closed the client, nRead
                // stays 0.
                if (mState.Client != null)
                    nRead = mState.Client.GetStream().EndRead(oResult);
            }
            catch (Exception) { }

            // After _Disconnect, IsConnected is false, so a late callback neither raises
            // _evReceive nor arms another read.
            if (mState.IsConnected)
            {
                if (nRead > 0)
                {
                    try
                    {
                        // Example: a 5-byte read gives a 5-byte vArray in binary mode, or the text
                        // those 5 bytes decode to in text mode. Each read is decoded on its own,
                        // so one _evReceive matches one TCP read, not one message as the peer
                        // framed it.
                        if (_BinaryMode)
                        {
                            oData.Value = string.Empty;
                            oData.vArray = new byte[nRead];
                            Array.Copy(mState.Buffer, oData.vArray, oData.vArray.Length);
                        }
                        else
                        {
                            oData.vArray = new byte[0];
                            oData.Value = mState.oEncoding.GetString(mState.Buffer, 0, nRead);
                        }

                        oData.Sender = mState.Remote;

                        _evReceive?.Invoke(_Key, oData);
                    }
                    catch (Exception) { }
                }

                // Zero bytes means the peer closed the stream or EndRead failed, and both cases
                // end in _Disconnect.
                if (nRead == 0)
                    _Disconnect();
                else if (mState.IsConnected)
                {
                    try
                    {
                        if (mState.Client != null)
                            mState.Client.GetStream().BeginRead(mState.Buffer, 0, mState.BufferSize, mState.ReadCallback, null);
                    }
                    catch (Exception) { }
                }
            }
            oData = new S_ReceiveData();
        }

        /// <summary>
        /// Called by users, by ConnectThread on failure, by OnRead and by Release. Every call
        /// resets the target and timeout to the Initialize defaults, sets Disconnected and raises
        /// _evDisconnect, whether or not a connection existed.
        /// </summary>
        public void _Disconnect()
        {
            StopConnectThread();

            try
            {
                if (mState.TextOut != null)
                {
                    mState.TextOut.Close();
                    mState.TextOut.Dispose();
                    mState.TextOut = null;
                }

                if (mState.BinaryOut != null)
                {
                    mState.BinaryOut.Close();
                    mState.BinaryOut.Dispose();
                    mState.BinaryOut = null;
                }

                if (mState.IsConnected)
                {
                    mState.Client.Close();
                    mState.Client = null;
                    mState.IsConnected = false;
                }
            }
            catch (Exception) { }

            mState.Remote.Address = string.Empty;
            mState.Remote.Port = 0;
            mState.TimeOut = 2000;

            _Status = EnumIpStatus.Disconnected;

            _evDisconnect?.Invoke(_Key);
        }

        /// <summary>
        /// Acts only in Connected status; while a send is in progress or the connection is down,
        /// the message is dropped without an error. In binary mode the text is encoded and sent
        /// synchronously. Otherwise it is queued, and the send thread is started if it is not
        /// already running.
        /// </summary>
        public void _Send(string Message)
        {
            if (_Status == EnumIpStatus.Connected)
            {
                if (_BinaryMode)
                {
                    _Send(mState.oEncoding.GetBytes(Message));
                    return;
                }

                Enqueue(Message);

                try
                {
                    // CreateSendThread replaces a finished thread with a fresh, unstarted one,
                    // because a thread cannot be started twice. IsAlive then decides whether to
                    // start it.
                    if (mState.Queue.Count > 0 && CreateSendThread())
                    {
                        if (!mSendWorker.oThread.IsAlive)
                            mSendWorker.oThread.Start();
                    }
                }
                catch (Exception) { }
            }
        }

        /// <summary>
        /// Binary sends bypass the queue and write on the caller's thread, with _evSend Start and
        /// End raised around the write. In text mode the bytes are decoded and routed to the queued
        /// string path.
        /// </summary>
        public void _Send(byte[] vArray)
        {
            if (_Status == EnumIpStatus.Connected)
            {
                if (!_BinaryMode)
                {
                    _Send(mState.oEncoding.GetString(vArray));
                    return;
                }

                // While this write runs, any other _Send call finds a status other than Connected
                // and does nothing.
                _Status = EnumIpStatus.SendInProgress;

                try
                {
                    _evSend?.Invoke(_Key, EnumSendStatus.Start, string.Empty);

                    mState.BinaryOut.Write(vArray);
                    mState.BinaryOut.Flush();

                    _evSend?.Invoke(_Key, EnumSendStatus.End, string.Empty);

                    _Status = EnumIpStatus.Connected;
                }
                catch (Exception V)
                {
                    _Status = EnumIpStatus.Connected;
                    _evError?.Invoke(_Key, EnumSendError.SendInProgress, V.Message);
                }
            }
        }

        /// <summary>
        /// Returns true even when an existing live thread is kept, and false only if creating the
        /// thread throws.
        /// </summary>
        private bool CreateSendThread()
        {
            bool bResult = false;

            try
            {
                if (mSendWorker.oThread == null || !mSendWorker.oThread.IsAlive)
                {
                    mSendWorker.oThread = null;
                    mSendWorker.oThread = new Thread(SendLoop);
                    mSendWorker.oThread.IsBackground = true;
                }
                bResult = true;
            }
            catch (Exception) { }
            return bResult;
        }

        /// <summary>
        /// Any exception from Thread.Abort is swallowed. The reference is cleared either way, so
        /// CreateSendThread builds a new thread next time.
        /// </summary>
        private void StopSendThread()
        {
            try
            {
                if (mSendWorker.oThread != null && mSendWorker.oThread.IsAlive)
                    mSendWorker.oThread.Abort();
            }
            catch (Exception) { }
            mSendWorker.oThread = null;
        }

        private bool CreateConnectThread(bool bStart)
        {
            bool bResult = false;

            try
            {
                if (mConnectWorker.oThread == null || !mConnectWorker.oThread.IsAlive)
                {
                    mConnectWorker.oThread = null;
                    mConnectWorker.oThread = new Thread(ConnectThread);
                    mConnectWorker.oThread.IsBackground = true;

                    if (bStart)
                        mConnectWorker.oThread.Start();
                }

                bResult = true;
            }
            catch (Exception) { }

            return bResult;
        }

        private void StopConnectThread()
        {
            try
            {
                // The current-thread check keeps ConnectThread from aborting itself when its
                // failure path calls _Disconnect.
                if (mConnectWorker.oThread != null && mConnectWorker.oThread.IsAlive && mConnectWorker.oThread != Thread.CurrentThread)
                    mConnectWorker.oThread.Abort();
            }
            catch (Exception) { }
            mConnectWorker.oThread = null;
        }

        /// <summary>
        /// Appends under the list's lock. SendLoop always takes the head, so messages go out in the
        /// order they were queued.
        /// </summary>
        private void Enqueue(string Message)
        {
            try
            {
                lock (mState.Queue)
                    mState.Queue.Add(Message);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Drains the queue on the send thread until it is empty, then clears the worker reference
        /// through StopSendThread. Items are taken only while _Status is Connected; in any other
        /// status the loop keeps checking without removing anything.
        /// </summary>
        private void SendLoop()
        {
            long nCount;
            StringBuilder sbMessage = new StringBuilder();

            try
            {
                while (true)
                {
                    if ((nCount = mState.Queue.Count) <= 0)
                        break;

                    switch (_Status)
                    {
                        case (EnumIpStatus.Connected):
                            {
                                sbMessage.Clear();
                                sbMessage.Append(mState.Queue[0]);

                                // An empty string is removed without a write or an _evSend call.
                                if (sbMessage.Length > 0)
                                    SendFirst();
                                else
                                    RemoveFirst();
                                break;
                            }
                    }
                }
            }
            catch (Exception) { }

            sbMessage.Clear();
            sbMessage = null;
            StopSendThread();
        }

        private void RemoveFirst()
        {
            try
            {
                lock (mState.Queue)
                    mState.Queue.RemoveAt(0);
            }
            catch (Exception) { }
        }

        /// <summary>
        /// The head is removed only after the write, whether it succeeds or fails. A failing
        /// message is therefore reported once through _evError and is not retried.
        /// </summary>
        private void SendFirst()
        {
            string sMessage = string.Empty;

            // While this is set, _Send(string) calls on other threads are ignored rather than
            // queued.
            _Status = EnumIpStatus.SendInProgress;

            try
            {
                sMessage = mState.Queue[0];
            }
            catch (Exception) { }

            try
            {
                _evSend?.Invoke(_Key, EnumSendStatus.Start, sMessage);

                mState.TextOut.Write(sMessage);
                mState.TextOut.Flush();

                _evSend?.Invoke(_Key, EnumSendStatus.End, sMessage);

                RemoveFirst();

                _Status = EnumIpStatus.Connected;
            }
            catch (Exception V)
            {
                _Status = EnumIpStatus.Connected;
                _evError?.Invoke(_Key, EnumSendError.SendInProgress, V.Message);
                RemoveFirst();
            }

            sMessage = null;
        }
    }
}
