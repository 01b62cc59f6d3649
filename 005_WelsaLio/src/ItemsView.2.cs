/*
 * Exposes count value-type items by reference, read either from an array or through a per-index
 * callback, with an optional action run on Dispose.
 */
using System;

namespace WelsaLio
{
    public readonly struct ItemsView<T> : IDisposable where T : struct
    {
        private readonly T[] array;
        private readonly int count;
        private readonly GetItemRefDelegate<T> getItem;
        private readonly Action onDispose;

        public ItemsView(T[] array, int count)
        {
            this.array = array;
            this.count = count;
            getItem = null;
            onDispose = null;
        }

        public ItemsView(int count, GetItemRefDelegate<T> getItem, Action onDispose)
        {
            array = null;
            this.count = count;
            this.getItem = getItem;
            this.onDispose = onDispose;
        }

        /// <summary>
        /// The callback takes over whenever set; otherwise the array is indexed directly, which
        /// checks the array's length, not count.
        /// </summary>
        public ref T this[int index] => ref getItem is null ? ref array[index] : ref this.getItem(index);

        public int Count => count;

        public void Dispose()
        {
            onDispose?.Invoke();
        }
    }
}
