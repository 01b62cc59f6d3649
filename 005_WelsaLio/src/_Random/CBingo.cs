/*
 * Draws values at random without repeats, like a bingo caller, until every value has come up once,
 * then starts a new round. The items list holds the values and drawnFlags marks, by position,
 * which ones have come out this round. Both _NextItem overloads first rebuild the items under
 * syncLock and then call DrawNext, which fits drawnFlags to the items and picks one undrawn
 * position.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace WelsaLio._Random
{
    public class CBingo : IDisposable
    {
        private bool disposedValue = false;

        /// <summary>
        /// Guards items and drawnFlags so a rebuild and the draw that follows run as one step.
        /// </summary>
        private object syncLock = new();
        private List<int> items = new();
        /// <summary>
        /// Parallel to items by index; DrawNext trims or pads it with false to match items.Count.
        /// </summary>
        private List<bool> drawnFlags = new();
        private Random random = new();

        public CBingo()
        {
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                // ReleaseResources empties both lists and drops the Random, so draws made
                // afterwards end in the catch and return -1.
                ReleaseResources();
            }
            disposedValue = true;
        }
        public void Dispose()
        {
            // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
            Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        private void ReleaseResources()
        {
            _Clear();

            random = null;
        }

        /// <summary>
        /// Empties both lists, so the next draw starts a fresh round with nothing marked.
        /// </summary>
        public void _Clear()
        {
            lock (syncLock)
            {
                items.Clear();
                drawnFlags.Clear();
            }
        }

        /// <param name="maxItems">items count</param>
        /// <returns>maxItems.Max == {items.Count}</returns>
        public int _NextItem(int maxItems)
        {
            // Stays -1 when maxItems is zero or negative, and nothing is changed.
            var tOut = -1;

            if (maxItems > 0)
            {
                lock(syncLock)
                {
                    // Trims or grows items by position; a new slot gets its own index as its
                    // value, so growing from 3 to 5 appends 3 and 4 and keeps the earlier entries
                    // and their flags.
                    if (maxItems < items.Count)
                    {
                        items.RemoveRange(maxItems, items.Count - maxItems);
                    }
                    for (; maxItems > items.Count; )
                    {
                        var index = items.Count;
                        items.Add(index);
                    }

                    tOut = DrawNext();
                }
            }

            return tOut;
        }

        /// <param name="vList">对比数据列表</param>
        /// <param name="bKeepOld">重建列表时是否要复刻原有getIndex位置的布尔值</param>
        public int _NextItem(List<int> vList, bool bKeepOld)
        {
            var tOut = -1;

            if (vList.Count > 0)
            {
                lock (syncLock)
                {
                    // Carries drawn marks over by value: each value drawn under the old list is
                    // marked at its first position in vList, and values missing from vList are
                    // dropped.
                    if (bKeepOld)
                    {
                        var vTempList = new List<int>();
                        for (var i = 0; i <= items.Count - 1; ++i)
                        {
                            if (i >= drawnFlags.Count)
                            {
                                break;
                            }
                            if (drawnFlags[i])
                            {
                                vTempList.Add(items[i]);
                            }
                        }
                        // If nothing had been drawn, the old flags stay as they are, by position,
                        // as they also do when bKeepOld is false.
                        if (vTempList.Count > 0)
                        {
                            var vTempBuf = new bool[vList.Count];
                            for (var i = 0; i <= vTempList.Count - 1; ++i)
                            {
                                var XIndex1 = vList.IndexOf(vTempList[i]);
                                if (XIndex1 >= 0)
                                {
                                    vTempBuf[XIndex1] = true;
                                }
                            }

                            drawnFlags.Clear();
                            drawnFlags.AddRange(vTempBuf);
                        }
                        vTempList.Clear();
                    }

                    items.Clear();
                    items.AddRange(vList);

                    if (items.Count > 0)
                    {
                        tOut = DrawNext();
                    }
                }
            }

            return tOut;
        }

        /// <summary>
        /// Returns the drawn value, or -1 when items is empty or an exception is swallowed.
        /// </summary>
        private int DrawNext()
        {
            var tOut = -1;

            if (items.Count > 0)
            {
                try
                {
                    if (drawnFlags.Count > items.Count)
                    {
                        var tmp0 = drawnFlags.Count;
                        drawnFlags.RemoveRange(items.Count, tmp0 - items.Count);
                    }
                    for (; drawnFlags.Count < items.Count;)
                    {
                        drawnFlags.Add(false);
                    }

                    var ItemsCount = 0;
                    for (var i = 0; i <= items.Count - 1; ++i)
                    {
                        if (!drawnFlags[i])
                        {
                            ItemsCount += 1;
                        }
                    }

                    // Every item has been drawn, so all flags are cleared and a new round begins.
                    if (ItemsCount <= 0)
                    {
                        for (var i = 0; i <= items.Count - 1; ++i)
                        {
                            drawnFlags[i] = false;
                        }
                        ItemsCount = items.Count;
                    }

                    int Index;
                    if (ItemsCount > 0)
                    {
                        // Index is 1-based among the undrawn items; with flags [T,F,T,F],
                        // Next(0,2) gives 0 or 1, so Index is 1 or 2.
                        Index = random.Next(0, ItemsCount) + 1;
                    }
                    else
                    {
                        Index = 1;
                    }

                    // Walks only the undrawn positions to the Index-th one; in the example Index 1
                    // picks position 1 and Index 2 picks position 3, which is then marked drawn.
                    var tmpIndex = 0;
                    for (var i = 0; i <= items.Count - 1; ++i)
                    {
                        if (!drawnFlags[i])
                        {
                            ++tmpIndex;
                            if (Index == tmpIndex)
                            {
                                drawnFlags[i] = true;
                                tOut = items[i];
                                break;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }

            return tOut;
        }
    }
}
