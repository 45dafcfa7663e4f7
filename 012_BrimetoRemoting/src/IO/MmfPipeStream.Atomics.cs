using System.Threading;

namespace Brimeto.Remoting.IO
{
    /// <summary>
    /// The shared-memory accessors of the pipe. Get reads plainly; Pull reads with a fence (the
    /// peer writes these from another thread or process); Push writes with a fence and wakes the
    /// reader. A block length below zero marks a free block, zero the end of stream, above zero
    /// the bytes pushed. A status says whether a buffer's reader is still there.
    /// </summary>
    public sealed partial class MmfPipeStream
    {
        /// <summary>The value ClearSharedState fills lengths with (bytes 0xFE).</summary>
        const int FreeBlockLength = unchecked((int)0xFEFEFEFE);

        unsafe int* IntAt(int offset) => (int*)((byte*)mmfPointer + offset);

        unsafe bool UnsafeAreBuffersOpen()
            => Volatile.Read(ref *IntAt(readStatusOffset)) == StatusBufferOpen
            && Volatile.Read(ref *IntAt(writeStatusOffset)) == StatusBufferOpen;

        unsafe int UnsafePullSession() => Volatile.Read(ref *IntAt(sessionOffset));

        unsafe int UnsafeIncrementSession() => Interlocked.Increment(ref *IntAt(sessionOffset));

        unsafe void UnsafeClearBufferStatuses()
        {
            Volatile.Write(ref *IntAt(header.statusOffsetA), StatusBufferOpen);
            Volatile.Write(ref *IntAt(header.statusOffsetB), StatusBufferOpen);
        }

        /// <summary>True when the peer no longer reads this side's write buffer.</summary>
        unsafe bool UnsafeIsWriteBufferClosed() => Volatile.Read(ref *IntAt(writeStatusOffset)) == StatusBufferClosed;

        unsafe void UnsafeCloseReadBuffer() => Volatile.Write(ref *IntAt(readStatusOffset), StatusBufferClosed);

        unsafe int UnsafePullReadBlockLength() => Volatile.Read(ref IntAt(readBlockLengthsOffset)[(int)readBlockIndex]);

        unsafe void UnsafeResetReadBlockLength() => Volatile.Write(ref IntAt(readBlockLengthsOffset)[(int)readBlockIndex], FreeBlockLength);

        unsafe int UnsafePullWriteBlockLength(BlockIndex index) => Volatile.Read(ref IntAt(writeBlockLengthsOffset)[(int)index]);

        unsafe void UnsafePushWriteBlockLength(int length)
        {
            Volatile.Write(ref IntAt(writeBlockLengthsOffset)[(int)writeBlockIndex], length);
            writeSignal.Set();
        }
    }
}
