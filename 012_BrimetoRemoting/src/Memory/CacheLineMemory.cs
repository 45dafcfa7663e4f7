/*
 * Computes byte offsets for a shared-memory layout without touching any memory. Each reservation
 * rounds the cursor up to an alignment (64 by default), returns the offset and size, and moves the
 * cursor past the region. EndOffset and the Length properties report the total. It is a ref
 * struct, so a copy advances independently of the original.
 */
using System;
using System.Runtime.CompilerServices;

namespace Brimeto.Remoting.Memory
{
    internal ref struct CacheLineMemory
    {
        /// <summary>
        /// All default reservations and EndOffset round to this value.
        /// </summary>
        static readonly int CacheLineSize = 64;

        readonly int _baseOffset;
        int _offset;
        /// <summary>
        /// Only ReserveField raises this value; it starts at 1, so LengthAsStruct then equals
        /// LengthActual.
        /// </summary>
        int _largestFieldSize;

        public CacheLineMemory(int baseOffset)
        {
            _baseOffset = baseOffset;
            _offset = baseOffset;
            _largestFieldSize = 1;
        }

        public int EndOffset => GetAlignedOffset(_offset);

        public bool IsLengthAligned => EndOffset == _offset;

        public int Length => EndOffset - _baseOffset;

        public int LengthActual => _offset - _baseOffset;

        /// <summary>
        /// Pads like a struct, to the largest field reserved with ReserveField, rather than to a
        /// whole cache line.
        /// </summary>
        public int LengthAsStruct => GetAlignedOffset(_offset, _largestFieldSize) - _baseOffset;

        public static int GetAlignedOffset(int offset) => GetAlignedOffset(offset, CacheLineSize);

        /// <summary>
        /// Rounds up: offset 68 with alignment 64 gives 128, 64 stays 64, and 0 stays 0.
        /// </summary>
        static int GetAlignedOffset(int offset, int alignment) => (offset + alignment - 1) / alignment * alignment;

        public void ReserveCacheLine(out MemoryRange range) => Reserve<byte>(CacheLineSize, out range);

        public void ReserveCacheLine(int count, out MemoryRange range) => Reserve<byte>(count * CacheLineSize, out range);

        public void Reserve<T>(int count, out int offset, out int size) where T : unmanaged => Reserve<T>(count, CacheLineSize, out offset, out size);

        public void Reserve<T>(out int offset, out int size) where T : unmanaged => Reserve<T>(1, out offset, out size);

        public void Reserve<T>(int count, out MemoryRange range) where T : unmanaged => Reserve<T>(count, CacheLineSize, out range);

        public void Reserve<T>(out MemoryRange range) where T : unmanaged => Reserve<T>(1, out range);

        public void ReserveField<T>(out MemoryRange range) where T : unmanaged => ReserveField<T>(1, out range);

        /// <summary>
        /// Aligns only to the element's own size, so consecutive fields pack like a struct's
        /// members.
        /// </summary>
        public void ReserveField<T>(int count, out MemoryRange range) where T : unmanaged
        {
            _largestFieldSize = Math.Max(_largestFieldSize, Unsafe.SizeOf<T>());
            Reserve<T>(count, Unsafe.SizeOf<T>(), out range);
        }

        void Reserve<T>(int count, int alignment, out MemoryRange range) where T : unmanaged
        {
            Reserve<T>(count, alignment, out var offset, out var size);
            range = new MemoryRange(offset, size);
        }

        void Reserve<T>(int count, int alignment, out int offset, out int size) where T : unmanaged
        {
            offset = GetAlignedOffset(_offset, alignment);
            size = count * Unsafe.SizeOf<T>();
            // Padding skipped before the offset is never returned; only the region's own size
            // counts.
            _offset = offset + size;
        }
    }
}
