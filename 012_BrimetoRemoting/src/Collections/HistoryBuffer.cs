using System;
using System.Collections.Generic;
using System.Threading;

namespace Brimeto.Remoting.Collections
{
    /// <summary>
    /// Simple circular buffer that keeps its contents using an array.
    /// </summary>
    /// <typeparam name="T">The type of the items in the <see cref="HistoryBuffer{T}"/>.</typeparam>
    /// <remarks>
    /// This uses an array for its internal storage. As it is run out of space, items
    /// in the buffer are overwritten based on the order they were added. The nicest way to
    /// look at this class is that it shows you the last X items that were added to
    /// the collection.
    /// </remarks>
    public sealed class HistoryBuffer<T> : IEnumerable<T>
    {
        /// <summary>
        /// Capacity must be at least 1, because the next index is taken modulo the array length.
        /// </summary>
        private readonly T[] _items;
        private int _currentIndex;

        /// <summary>
        /// Initializes an instance of the <see cref="HistoryBuffer{T}"/> class.
        /// </summary>
        /// <param name="capacity">The number of items that can be stored for the HistoryBuffer.</param>
        public HistoryBuffer(int capacity, IEqualityComparer<T> equalityComparer = null)
        {
            _items = new T[capacity];
            _currentIndex = 0;
            EqualityComparer = equalityComparer ?? EqualityComparer<T>.Default;
        }

        private IEqualityComparer<T> EqualityComparer { get; }

        /// <summary>
        /// Adds an item to the next slot in the HistoryBuffer and then moves the pointer to the next item available
        /// slot forward in the buffer.
        /// </summary>
        /// <param name="item">The value to add to the HistoryBuffer.</param>
        public void Add(T item)
        {
            var index = GetNextIndex();
            _items[index] = item;
        }

        /// <summary>
        /// Scans every slot, including slots never written. Those hold default(T), so
        /// Contains(default) is true until the buffer has wrapped.
        /// </summary>
        public bool Contains(T item)
        {
            for (int i = 0; i < _items.Length; i++)
            {
                if (EqualityComparer.Equals(item, _items[i]))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns an enumerator that iterates through the <see cref="HistoryBuffer{T}"/>.
        /// </summary>
        /// <returns>A <see cref="IEnumerator{T}"/> that can be used to iterate through the collection.</returns>
        /// <remarks>The enumerator will iterate through all items in the buffer, it is recommended before using this to call
        /// Contains() to verify that data has been entered into the buffer since the buffer was initialized or in a long while.</remarks>
        public IEnumerator<T> GetEnumerator()
        {
            // Yields items in array order, not insertion order, and includes unwritten default
            // slots.
            return ((IEnumerable<T>)_items).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        /// <summary>
        /// The compare-exchange claims the current slot and advances the index, so concurrent Adds
        /// get distinct slots. With capacity 3, the slot after 2 is 0. The array write that follows
        /// is not synchronized with readers.
        /// </summary>
        private int GetNextIndex()
        {
            int tmp = _currentIndex;
            int newIndex;
            do
            {
                newIndex = tmp;
                int nextIndex = (tmp + 1) % _items.Length;
                tmp = Interlocked.CompareExchange(ref _currentIndex, nextIndex, newIndex);
            } while (tmp != newIndex);

            return tmp;
        }
    }
}
