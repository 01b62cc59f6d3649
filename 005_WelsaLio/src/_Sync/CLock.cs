/*
 * Keeps named locks, keyed by string, in one growing array of entries guarded by a single spin
 * flag. _Lock retries every 5 ms: it takes the global flag, finds or appends the key's entry,
 * claims it when its count is zero or below, and releases the flag before sleeping or returning.
 * _Unlock raises a shared request flag that holds back pending _Lock attempts, takes the global
 * flag, decrements the key's count and then clears the request. Callers pair each _Lock with an
 * _Unlock on the same key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using WelsaLio._Date;

namespace WelsaLio._Sync
{
    public class CLock
    {
        /// <summary>
        /// Two flags shared by every key: LockFlag guards all reads and writes of mEntries, and
        /// UnlockRequest, while 1, keeps _Lock from trying to take LockFlag so _Unlock can get it.
        /// </summary>
        private struct GlobalState
        {
            public long LockFlag; // 0:Unlocked, 1:Locked, 
            public long UnlockRequest; // 0:CanLock, 1:RequsetUnlock
        }
        private GlobalState mState;

        public CLock()
        {
        }

        /// <summary>
        /// When above zero, a waiter that has waited at least this many milliseconds takes a held
        /// key anyway by raising its count; zero or below means wait without limit.
        /// </summary>
        private long mTimeOutMS = 0; // Allow Dead Lock Miliseconds
        public long TimeOutMS
        {
            get { return mTimeOutMS; }
            set { mTimeOutMS = value; }
        }

        /// <summary>
        /// Used only when TimeOutMS is zero or below: after this many milliseconds of waiting,
        /// _evNotifyTimeOutLog is raised once per _Lock call; zero or below turns it off.
        /// </summary>
        private long mTimeOutLogMS = 6000; // TimeOut Miliseconds
        public long TimeOutLogMS
        {
            get { return mTimeOutLogMS; }
            set { mTimeOutLogMS = value; }
        }

        public delegate void _evNotifyTimeOutLogEventHandler(string Key, string Comment);
        private _evNotifyTimeOutLogEventHandler mNotifyTimeOutLog = null;
        public event _evNotifyTimeOutLogEventHandler _evNotifyTimeOutLog
        {
            // Each pass combines the handler with the last seen delegate and stores the result
            // only if the field still holds that delegate, otherwise it retries with the newer
            // one, so concurrent adds and removes are not lost.
            add
            {
                _evNotifyTimeOutLogEventHandler vHandler1 = mNotifyTimeOutLog;
                _evNotifyTimeOutLogEventHandler vHandler2;
                do
                {
                    vHandler2 = vHandler1;
                    _evNotifyTimeOutLogEventHandler vCombinedHandler = (_evNotifyTimeOutLogEventHandler)Delegate.Combine(vHandler2, value);
                    vHandler1 = Interlocked.CompareExchange(ref mNotifyTimeOutLog, vCombinedHandler, vHandler2);
                }
                while ((vHandler1 != vHandler2));
            }
            // Same retry loop as add, removing the handler instead.
            remove
            {
                _evNotifyTimeOutLogEventHandler vHandler1 = mNotifyTimeOutLog;
                _evNotifyTimeOutLogEventHandler vHandler2;
                do
                {
                    vHandler2 = vHandler1;
                    _evNotifyTimeOutLogEventHandler vCombinedHandler = (_evNotifyTimeOutLogEventHandler)Delegate.Remove(vHandler2, value);
                    vHandler1 = Interlocked.CompareExchange(ref mNotifyTimeOutLog, vCombinedHandler, vHandler2);
                }
                while ((vHandler1 != vHandler2));
            }
        }

        /// <summary>
        /// One slot per key ever locked; Count is the number of current holders, above 1 only after
        /// a timeout takeover, and below zero if a key is unlocked more often than locked.
        /// </summary>
        private struct KeyEntry
        {
            public string Key;
            public string Comment;
            public long Count; // count
            public long LockFlag; // 0:Unlocked, 1:Locked, 
        }
        /// <summary>
        /// Starts empty and grows by one slot per new key; slots are dropped only when the whole
        /// table is reset.
        /// </summary>
        private KeyEntry[] mEntries = new KeyEntry[0];

        /// <summary>
        /// Linear search returning the first slot whose key string.Compare reports equal, or -1
        /// when none matches; both callers hold the global flag, so the array is not replaced
        /// during the scan.
        /// </summary>
        private int FindIndex(string key)
        {
            int index = -1;
            try
            {
                for (int i = 0; i <= mEntries.Length - 1; i++)
                {
                    if (string.Compare(mEntries[i].Key, key) == 0)
                    {
                        index = i;
                        break;
                    }
                }
            }
            catch(Exception ex)
            {
            }
            return index;
        }

        public void _Lock(string Key, string Comment)
        {
            long index = 0;
            // Taken once, so both timeouts count from the first attempt rather than from each
            // retry.
            DateTime startTime = DateTime.UtcNow;
            bool logged = false;
            bool acquired = false;
            while (true)
            {
                // While an _Unlock is pending, this pass goes straight to the 5 ms sleep.
                if (Interlocked.Read(ref mState.UnlockRequest) == 0)
                {
                    bool entered = false;
                    bool globalLocked = false;
                    bool entryLocked = false;
                    // A plain read first, so a busy flag is not hit with exchanges; the exchange
                    // below still decides which thread wins.
                    if (Interlocked.Read(ref mState.LockFlag) == 0)
                    {
                        try
                        {
                            // Every path takes the global flag first, so no other thread can read,
                            // update or grow the table meanwhile.
                            if (Interlocked.Exchange(ref mState.LockFlag, 1) == 0)
                            {
                                entered = true;
                                globalLocked = true;
                                index = FindIndex(Key);
                                if (index >= 0)
                                {
                                    // An existing key also takes its own entry flag.
                                    if (Interlocked.Exchange(ref mEntries[index].LockFlag, 1) == 0)
                                    {
                                        entryLocked = true;
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                        }
                    }
                    if (entered)
                    {
                        try
                        {
                            // Unknown key: append it already held with Count 1. Example: with 3
                            // slots the array is reallocated to 4, the 3 old slots are copied and
                            // the key goes into index 3.
                            if (index < 0)
                            {
                                index = mEntries.Length;
                                // Once more than 40000 slots exist, the table is emptied before
                                // appending, so every earlier key, held or not, loses its entry
                                // and the new key takes index 0.
                                if (index > 40000)
                                {
                                    mEntries = null;
                                    mEntries = new KeyEntry[0];
                                    index = mEntries.Length;
                                }
                                var prevEntries = mEntries;
                                mEntries = new KeyEntry[mEntries.Length + 1];
                                if (prevEntries != null)
                                {
                                    // The minimum always equals the old length, since the new
                                    // array is one slot longer.
                                    Array.Copy(prevEntries, mEntries, Math.Min(mEntries.Length + 1, prevEntries.Length));
                                }
                                mEntries[index].Key = Key;
                                mEntries[index].Comment = Comment;
                                mEntries[index].Count = 1;
                                acquired = true;
                            }
                            else
                            {
                                // A key with no holder, or with a count below zero, is claimed by
                                // setting the count to exactly 1.
                                if (mEntries[index].Count <= 0)
                                {
                                    mEntries[index].Comment = Comment;
                                    mEntries[index].Count = 1;
                                    acquired = true;
                                }
                                else
                                {
                                    if (this.TimeOutMS > 0)
                                    {
                                        if (WelsaLio._Date.modDate._ElapsedMilliseconds(startTime) >= this.TimeOutMS)
                                        {
                                            // Timeout takeover: the key is now shared, so each
                                            // holder's _Unlock must run before the count returns
                                            // to zero. Example: Count 1, and a waiter with
                                            // TimeOutMS 1000 still blocked after 1000 ms sets it
                                            // to 2.
                                            mEntries[index].Count++;
                                            acquired = true;
                                        }
                                    }
                                    else
                                    {
                                        if (this.TimeOutLogMS > 0 && !logged)
                                        {
                                            if (WelsaLio._Date.modDate._ElapsedMilliseconds(startTime) >= this.TimeOutLogMS)
                                            {
                                                logged = true;
                                                // logged limits this to one notice per call while
                                                // the loop keeps waiting.
                                                mNotifyTimeOutLog?.Invoke(Key, Comment);
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                        }

                        // Both flags are released on every pass, acquired or not, so other callers
                        // and _Unlock can get in during the sleep.
                        if (entryLocked)
                        {
                            Interlocked.Exchange(ref mEntries[index].LockFlag, 0);
                        }
                        if (globalLocked)
                        {
                            Interlocked.Exchange(ref mState.LockFlag, 0);
                        }
                        if (acquired)
                        {
                            break;
                        }
                    }
                }
                else
                {
                    // While an unlock is pending, this caller only waits; the holder of the global
                    // flag releases it itself.
                }
                Thread.Sleep(5);
            }
        }

        /// <summary>
        /// Never gives up: it retries every 3 ms until it holds the global flag.
        /// </summary>
        public void _Unlock(string Key)
        {
            // Raised first so that _Lock callers stop competing for the global flag while this
            // call waits for it.
            Interlocked.Exchange(ref mState.UnlockRequest, 1);
            while (true)
            {
                if (Interlocked.CompareExchange(ref mState.LockFlag, 1, 0) == 0)
                {
                    try
                    {
                        long index = FindIndex(Key);
                        if (index >= 0)
                        {
                            // The last holder clears the comment; a key unlocked while not held
                            // drops to -1, which _Lock still treats as free. An unknown key leaves
                            // the table unchanged.
                            if (mEntries[index].Count <= 1)
                            {
                                mEntries[index].Comment = string.Empty;
                            }
                            mEntries[index].Count--;
                            mEntries[index].LockFlag = 0;
                        }
                    }
                    catch (Exception ex)
                    {
                    }
                    Interlocked.Exchange(ref mState.LockFlag, 0);
                    break;
                }
                else
                {
                    // Waits for the thread holding the global flag to finish.
                    Thread.Sleep(3);
                }
            }
            // Cleared only after the global flag is released, which lets _Lock callers try again.
            Interlocked.Exchange(ref mState.UnlockRequest, 0);
        }
    }
}
