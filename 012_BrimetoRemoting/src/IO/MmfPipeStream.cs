/*
 * Runs a two-way byte stream between a host and a client process over one named memory-mapped
 * file. The host builds a Header, writes it at offset 0 and clears the shared slots; the client
 * maps the same name, reads the header and validates it. The rest of the file holds a session
 * counter, two status words and two rings (A and B) of fixed-size blocks, each ring with its own
 * array of block lengths. The host reads ring A and writes ring B, and the client does the
 * reverse. A writer fills its current block and publishes the block's length. A reader polls that
 * length, then spins, then waits on a named event, consumes the bytes, resets the length and moves
 * on; a handshake must pass before normal traffic.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;
using Brimeto.Remoting.Memory;
using SeekOrigin = System.IO.SeekOrigin;
using Thread = System.Threading.Thread;

namespace Brimeto.Remoting.IO
{
    [DebuggerDisplay("{DebuggerDisplay,nq}")]
    public sealed partial class MmfPipeStream : Stream
    {
        /// <summary>
        /// Fixed record stored at offset 0 of the mapping; every offset in it is a byte offset from
        /// the start of the mapping, so both processes can locate the same regions.
        /// </summary>
        internal readonly struct Header
        {
            /// <summary>
            /// First field of the header; EnsureValid rejects any mapping whose first eight bytes
            /// differ from this value.
            /// </summary>
            public static readonly long BrimetoPipeMagicNumber = 0x45504950424D5254;

            /// <summary>
            /// One long at each end with twelve ints between gives 64 bytes, exactly one cache
            /// line, so the first region reserved after the header is already aligned.
            /// </summary>
            public static readonly int HeaderSize = Marshal.SizeOf<Header>();

            public readonly long magicNumber;
            public readonly int version;
            public readonly int totalSize;
            public readonly int blockSize;
            public readonly int blockCount;
            /// <summary>
            /// Ring A blocks are read by the host and written by the client; ring B is the
            /// opposite.
            /// </summary>
            public readonly int blocksOffsetA;
            public readonly int blocksOffsetB;
            public readonly int blockLengthsOffsetA;
            public readonly int blockLengthsOffsetB;
            public readonly int statusOffsetA;
            public readonly int statusOffsetB;
            public readonly int sessionOffset;
            public readonly int reserved0;

            /// <summary>Reserved for future use. Must be zero.</summary>
            public readonly long reserved1;

            /// <summary>
            /// Lays the regions out in a fixed order, each on its own 64-byte line. Example with
            /// requestedBlockSize 100 and blockCount 4: blockSize 128; session 64, statusA 128,
            /// statusB 192, lengthsA 256 (16 bytes), blocksA 320 (512 bytes), lengthsB 832, blocksB
            /// 896, totalSize 1408.
            /// </summary>
            public Header(int requestedBlockSize, int blockCount)
            {
                if (requestedBlockSize <= 0)
                    throw new ArgumentOutOfRangeException(nameof(blockCount), $"Block size must be a positive number (blockSize = {requestedBlockSize}).");

                if (blockCount <= 0)
                    throw new ArgumentOutOfRangeException(nameof(blockCount), $"Block count must be a positive number (blockCount = {blockCount}).");

                magicNumber = BrimetoPipeMagicNumber;
                version = 0;
                // Rounds up to a multiple of 64, so 100 becomes 128 while 64 stays 64; every block
                // therefore starts on a cache-line boundary.
                blockSize = CacheLineMemory.GetAlignedOffset(requestedBlockSize);
                this.blockCount = blockCount;

                var blocksSize = blockSize * this.blockCount;
                var mem = new CacheLineMemory(HeaderSize);
                mem.Reserve<int>(out sessionOffset, out _);
                mem.Reserve<int>(out statusOffsetA, out _);
                mem.Reserve<int>(out statusOffsetB, out _);
                mem.Reserve<int>(blockCount, out blockLengthsOffsetA, out _);
                mem.Reserve<byte>(blocksSize, out blocksOffsetA, out _);
                mem.Reserve<int>(blockCount, out blockLengthsOffsetB, out _);
                mem.Reserve<byte>(blocksSize, out blocksOffsetB, out _);
                // EndOffset is the cursor rounded up to 64, so the mapping size is itself a whole
                // number of cache lines.
                totalSize = mem.EndOffset;

                reserved0 = 0;
                reserved1 = 0;
            }

            /// <summary>Throws an exception if any changes were detected in this header.</summary>
            public void EnsureValid()
            {
                // A client opening a name that holds some other data fails here before it trusts
                // any offset.
                if (magicNumber != BrimetoPipeMagicNumber)
                    throw Exceptions.CorruptedInternalState("Broken header (0x" + magicNumber.ToString("x8") + ").");

                // Blocks need at least eight bytes because the handshake writes two ints into
                // block 0 of each ring.
                if (blockSize < sizeof(long) || blockCount <= 0 || totalSize < HeaderSize)
                    throw Exceptions.CorruptedInternalState($"Broken header (blockSize = {blockSize}, blockCount = {blockCount}, totalSize = {totalSize}).");

                // The products are computed in long so that hostile or garbage header values
                // cannot overflow before the range checks.
                var blocksSize = (long)blockSize * blockCount;
                var blockLengthsSize = (long)blockCount * sizeof(int);

                if (!IsInRange(sessionOffset, sizeof(int)) ||
                    !IsInRange(statusOffsetA, sizeof(int)) ||
                    !IsInRange(statusOffsetB, sizeof(int)) ||
                    !IsInRange(blockLengthsOffsetA, blockLengthsSize) ||
                    !IsInRange(blockLengthsOffsetB, blockLengthsSize) ||
                    !IsInRange(blocksOffsetA, blocksSize) ||
                    !IsInRange(blocksOffsetB, blocksSize))
                    throw Exceptions.CorruptedInternalState("Broken header (layout does not fit in the pipe).");
            }

            /// <summary>
            /// A region is accepted when it starts after the header and ends within totalSize; the
            /// sum is computed in long because length is long.
            /// </summary>
            bool IsInRange(int offset, long length) => offset >= HeaderSize && offset + length <= totalSize;
        }

        /// <summary>
        /// Typed ring slot number; it converts to int implicitly, but an int becomes a BlockIndex
        /// only by an explicit cast.
        /// </summary>
        internal readonly struct BlockIndex : IEquatable<BlockIndex>
        {
            public readonly int Value;

            public BlockIndex(int value) => Value = value;

            public static BlockIndex Zero => new BlockIndex(0);

            public static implicit operator int(BlockIndex index) => index.Value;

            public static explicit operator BlockIndex(int value) => new BlockIndex(value);

            public bool Equals(BlockIndex other) => Value == other.Value;

            public override bool Equals(object obj)
            {
                if (obj is BlockIndex other)
                    return Equals(other);
                return false;
            }

            public override int GetHashCode() => Value.GetHashCode();

            public override string ToString() => Value.ToString();
        }

        /// <summary>
        /// The helpers return exceptions rather than throw them, so each call site reads as `throw
        /// Exceptions.X(...)`.
        /// </summary>
        static class Exceptions
        {
            public static RemotingIOException BrokenPipe(string message) => new RemotingIOException("Broken pipe: " + message);

            public static RemotingException CorruptedInternalState(string message) => new RemotingException("The internal state of the pipe has been corrupted: " + message);

            public static ObjectDisposedException ObjectDisposed<T>(T @this)
            {
                if (@this is MmfPipeStream pipe)
                    return new ObjectDisposedException(typeof(T).FullName + ": '" + pipe.Name + "'");
                return new ObjectDisposedException(typeof(T).FullName);
            }

            public static RemotingTimeoutException PipeTimeout(string message) => new RemotingTimeoutException("Broken pipe: " + message);

            public static NotSupportedException SeekingIsNotSupported() => new NotSupportedException("The stream does not support seeking.");
        }

        /// <summary>
        /// Two distinct marker values for a direction's status word.
        /// </summary>
        const int StatusBufferClosed = 0xADDE;  // 44510
        const int StatusBufferOpen = 0xFECA;    // 65226

        /// <summary>
        /// Each side sends its own tag and expects the other's, so two hosts or two clients on one
        /// pipe fail the handshake.
        /// </summary>
        const uint HandshakeHost = unchecked((uint)-1095041334); // 0xBEBAFECA
        const uint HandshakeClient = 0x0DD001C0;                 // 231735744

        /// <summary>
        /// Upper bound on how long HandshakeCore waits for the peer's handshake block.
        /// </summary>
        static readonly int HandshakeTimeoutInMs = 2000;

        /// <summary>
        /// Back-off waits in milliseconds used by GetSleepTime; rounds beyond the table keep using
        /// the last entry, 144.
        /// </summary>
        static readonly int[] SleepTimesInMilliseconds = {
            0, 1, 1, 2, 3, 5, 8, 13, 21, 34, 55, 89, 144
        };

        readonly Header header;
        readonly MemoryMappedFile mmf;
        readonly MemoryMappedViewAccessor mmfView;
        /// <summary>
        /// Base address of the whole view; it stays valid because the constructor adds a reference
        /// to the view handle, and Dispose releases it.
        /// </summary>
        readonly IntPtr mmfPointer;

        readonly int readBlocksOffset;
        readonly int writeBlocksOffset;
        readonly int readBlockLengthsOffset;
        readonly int writeBlockLengthsOffset;
        readonly int readStatusOffset;
        readonly int writeStatusOffset;
        readonly int sessionOffset;

        readonly EventWaitHandle readSignal;
        readonly EventWaitHandle writeSignal;

        /// <summary>
        /// Read cursor: readLength of -1 means no block is held, so the first read (position 0
        /// &gt;= -1) always acquires a block.
        /// </summary>
        BlockIndex readBlockIndex;
        int readPosition;
        int readLength = -1;

        /// <summary>
        /// Write cursor: writePosition counts bytes already placed in the current block; 0 means
        /// nothing is pending to push.
        /// </summary>
        BlockIndex writeBlockIndex;
        int writePosition;

        /// <summary>
        /// Host and client take different paths only to obtain the header. Both then map the whole
        /// file, pin the view, open the two named events and pick their read and write sides.
        /// </summary>
        MmfPipeStream(string name, bool isHost, int blockSize, int blockCount)
        {
            Name = name;
            IsHost = isHost;

            if (!isHost)
            {
                // A client always takes its layout from the header that the host wrote.
                if (blockSize != 0 || blockCount != 0)
                    Trace.TraceWarning("MmfPipeStream: blockSize and blockCount are ignored for the client.");
            }

            if (isHost)
            {
                header = new Header(blockSize, blockCount);
                // CreateNew fails if a mapping with this name already exists, so two hosts cannot
                // share one name.
                mmf = MemoryMappedFile.CreateNew(name, header.totalSize);

                using var temp = mmf.CreateViewAccessor(0, Header.HeaderSize);
                temp.Write(0, ref header);
            }
            else
            {
                mmf = MemoryMappedFile.OpenExisting(name);

                using var temp = mmf.CreateViewAccessor(0, Header.HeaderSize);
                temp.Read(0, out header);
                // Header fields come from another process, so they are validated before any offset
                // is used.
                header.EnsureValid();
            }

            mmfView = mmf.CreateViewAccessor();

            // The view can be larger than totalSize, but a smaller view means the header claims
            // memory that is not mapped.
            if (header.totalSize > mmfView.Capacity)
            {
                mmfView.Dispose();
                mmf.Dispose();
                throw Exceptions.CorruptedInternalState($"Broken header (totalSize = {header.totalSize}, capacity = {mmfView.Capacity}).");
            }

            var refAdded = false;
            // The added reference keeps the view mapped while mmfPointer is used; Dispose balances
            // it with DangerousRelease.
            mmfView.SafeMemoryMappedViewHandle.DangerousAddRef(ref refAdded);
            mmfPointer = mmfView.SafeMemoryMappedViewHandle.DangerousGetHandle();

            // Whichever side runs first creates each event and the other opens it; the created
            // flag is discarded because either order is valid.
            var aBufferSignal = new EventWaitHandle(false, EventResetMode.AutoReset, PipeNames.GetBufferSignalSemaphoreName(name, 'A'), out _);
            var bBufferSignal = new EventWaitHandle(false, EventResetMode.AutoReset, PipeNames.GetBufferSignalSemaphoreName(name, 'B'), out _);

            // The sides mirror each other, so each side's write ring, lengths, status and signal
            // are the other side's read counterparts.
            if (isHost)
            {
                readBlocksOffset = header.blocksOffsetA;
                writeBlocksOffset = header.blocksOffsetB;

                readBlockLengthsOffset = header.blockLengthsOffsetA;
                writeBlockLengthsOffset = header.blockLengthsOffsetB;

                readStatusOffset = header.statusOffsetA;
                writeStatusOffset = header.statusOffsetB;

                sessionOffset = header.sessionOffset;

                readSignal = aBufferSignal;
                writeSignal = bBufferSignal;
            }
            else
            {
                readBlocksOffset = header.blocksOffsetB;
                writeBlocksOffset = header.blocksOffsetA;

                readBlockLengthsOffset = header.blockLengthsOffsetB;
                writeBlockLengthsOffset = header.blockLengthsOffsetA;

                readStatusOffset = header.statusOffsetB;
                writeStatusOffset = header.statusOffsetA;

                sessionOffset = header.sessionOffset;

                readSignal = bBufferSignal;
                writeSignal = aBufferSignal;
            }

            // Only the host clears shared state; a client joining later must leave what the host
            // already set up.
            if (isHost)
                ClearSharedState();
        }

        /// <summary>
        /// Dispose(false) only marks the object disposed, so a finalizer never writes to shared
        /// memory or touches the events.
        /// </summary>
        ~MmfPipeStream()
        {
            Dispose(false);
        }

        public string Name { get; }

        public bool IsHost { get; }

        /// <summary>
        /// Read from shared memory on every call; the value is not cached.
        /// </summary>
        public bool IsOpen => UnsafeAreBuffersOpen();

        public override bool CanRead => true;

        public override bool CanSeek => false;

        public override bool CanWrite => true;

        public override long Length => throw Exceptions.SeekingIsNotSupported();

        public override long Position
        {
            get => throw Exceptions.SeekingIsNotSupported();
            set => throw Exceptions.SeekingIsNotSupported();
        }

        /// <summary>
        /// When true, WriteByte pushes a one-byte block after every byte; Write pushes every chunk
        /// regardless of this setting.
        /// </summary>
        public bool AutoFlush { get; set; } = false;

        bool IsDisposed { get; set; } = false;

        string DebuggerDisplay => "MmfPipeStream(" + Name + ")";

        public static MmfPipeStream CreateNew(string name, int blockSize, int blockCount, bool autoFlush = false)
            => new MmfPipeStream(name, true, blockSize, blockCount) { AutoFlush = autoFlush };

        public static MmfPipeStream OpenExisting(string name, bool autoFlush = false)
            => new MmfPipeStream(name, false, 0, 0) { AutoFlush = autoFlush };

        /// <summary>
        /// Order matters: CloseBuffers writes through mmfPointer, so it runs while the view is
        /// still mapped, and the pin is released before the view and the mapping are disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (IsDisposed)
                return;

            if (disposing)
            {
                CloseBuffers();
                readSignal?.Dispose();
                writeSignal?.Dispose();

                mmfView.SafeMemoryMappedViewHandle.DangerousRelease();
                mmfView.Dispose();
                mmf.Dispose();
            }

            IsDisposed = true;
        }

        /// <summary>
        /// Publishes the partly filled write block; it does nothing when no bytes are pending.
        /// </summary>
        public override void Flush() => PushWriteBlock();

        /// <summary>Reads a session id that will be issued by the next handshake.</summary>
        /// <remarks>This method does not change any internal states of the pipe. It may not work well in concurrent service.</remarks>
        public int GetNextSessionId() => UnsafePullSession() + 1;

        /// <summary>
        /// The id must equal the value the host's ServerHandshake takes from the shared session
        /// counter, or both sides fail the id check.
        /// </summary>
        public void ClientHandshake(int sessionId) => HandshakeCore(sessionId, HandshakeClient, HandshakeHost);

        public void ServerHandshake()
        {
            // The host moves the shared session counter forward and offers the resulting value to
            // the client.
            var sessionId = UnsafeIncrementSession();
            HandshakeCore(sessionId, HandshakeHost, HandshakeClient);
        }

        /// <summary>Performs a handshake.</summary>
        /// <remarks>
        /// A handshake protocol uses the blocks and block lengths (A or B) of the write buffer. 
        /// When a handshake protocol is executed, a pipe must be either ready to send or ready to receive.
        /// </remarks>
        public void HandshakeCore(int sessionId, uint handshake, uint expectedHandshake)
        {
            // Sends an eight-byte block (tag, session id), then waits for the peer's block. On a
            // timeout, an end-of-stream marker, a wrong tag or a wrong id, it closes the buffers
            // before throwing so the peer also sees the pipe closed.
            UnsafeWriteHandshakeAndPush(handshake, sessionId);

            // The timeout check comes first because TryAcquireReadBlock also sets isEndOfStream
            // when it returns false.
            if (!TryAcquireReadBlock(HandshakeTimeoutInMs, out var isEndOfStream))
            {
                CloseBuffers();
                throw Exceptions.PipeTimeout("Handshake failed because timeout expired before any data was received.");
            }
            if (isEndOfStream)
            {
                CloseBuffers();
                throw Exceptions.BrokenPipe("Handshake failed because the pipe has been closed.");
            }

            UnsafeReadHandshakeAndRelease(out var readHandshake, out var readSessionId);

            if (readHandshake != expectedHandshake)
            {
                CloseBuffers();
                throw Exceptions.BrokenPipe("Handshake failed because the received data was bad.");
            }

            if (readSessionId != sessionId)
            {
                CloseBuffers();
                throw Exceptions.BrokenPipe($"Handshake failed because the received session id was invalid (Expected = {sessionId}, Actual = {readSessionId}).");
            }
        }

        /// <summary>
        /// It acquires a new block once the current one is used up, including the first call when
        /// readLength is -1. The block is released as soon as its last byte is read, so the writer
        /// can reuse the slot before the next call.
        /// </summary>
        public override int ReadByte()
        {
            EnsureNotDisposed();
            if (readPosition >= readLength)
            {
                AcquireReadBlock(out var eosReached);
                if (eosReached)
                    return -1;
                // The block length comes from the other process and is checked against blockSize
                // before it is used as a bound.
                EnsureReadLengthInRange();
            }
            var b = ReadByteCore((int)readBlockIndex, readPosition);
            readPosition++;

            if (readPosition == readLength)
                ReleaseReadBlock();

            return b;
        }

        /// <summary>
        /// Returns at most what remains in the current block. With 100 bytes available and count 30
        /// it returns 30; the next call returns up to the remaining 70 before any new block is
        /// taken. Returns 0 at end of stream.
        /// </summary>
        public override int Read(byte[] buffer, int offset, int count)
        {
            EnsureNotDisposed();
            if (readPosition >= readLength)
            {
                AcquireReadBlock(out var eosReached);
                if (eosReached)
                    return 0;
                EnsureReadLengthInRange();
            }

            var bytesLeft = readLength - readPosition;
            if (bytesLeft > count)
                bytesLeft = count;

            // The source address is the base, plus the read ring offset, plus index times
            // blockSize, plus the position within the block.
            Marshal.Copy(mmfPointer + readBlocksOffset + (int)readBlockIndex * header.blockSize + readPosition, buffer, offset, bytesLeft);
            readPosition += bytesLeft;

            if (readPosition == readLength)
                ReleaseReadBlock();

            return bytesLeft;
        }

        /// <summary>
        /// The byte goes straight into the shared block; the block is published when it becomes
        /// full or when AutoFlush is set.
        /// </summary>
        public override void WriteByte(byte value)
        {
            EnsureNotDisposed();

            WriteByteCore((int)writeBlockIndex, writePosition, value);
            writePosition++;

            if (AutoFlush || writePosition == header.blockSize)
                PushWriteBlock();
        }

        /// <summary>
        /// Bytes left by earlier WriteByte calls are pushed first, so this data starts a fresh
        /// block. Each chunk then becomes its own block: with blockSize 128 and count 300 the
        /// blocks hold 128, 128 and 44 bytes, with three pushes.
        /// </summary>
        public override void Write(byte[] buffer, int offset, int count)
        {
            EnsureNotDisposed();

            if (writePosition > 0)
                PushWriteBlock();

            while (count > 0)
            {
                var spaceLeft = header.blockSize - writePosition;
                var bytesToCopy = count > spaceLeft ? spaceLeft : count;
                var target = mmfPointer + writeBlocksOffset + (int)writeBlockIndex * header.blockSize + writePosition;

                Marshal.Copy(buffer, offset, target, bytesToCopy);
                writePosition += bytesToCopy;
                offset += bytesToCopy;
                count -= bytesToCopy;
                PushWriteBlock();
            }
        }

        /// <summary>
        /// No bounds check here; callers keep position below readLength, which is at most
        /// blockSize.
        /// </summary>
        unsafe byte ReadByteCore(int blockIndex, int position)
        {
            var pBuffer = (byte*)mmfPointer;
            return pBuffer[readBlocksOffset + blockIndex * header.blockSize + position];
        }

        unsafe void WriteByteCore(int blockIndex, int position, byte value)
        {
            var pBuffer = (byte*)mmfPointer;
            pBuffer[writeBlocksOffset + blockIndex * header.blockSize + position] = value;
        }

        /// <summary>
        /// Reads the first block of the read ring directly, so it expects both sides' cursors at
        /// block 0, as after construction or Reset.
        /// </summary>
        unsafe void UnsafeReadHandshakeAndRelease(out uint handshake, out int sessionId)
        {
            const int handshakeSize = 8;

            var pBuffer = (byte*)mmfPointer;
            var ptr = (int*)(pBuffer + readBlocksOffset);

            handshake = (uint)*ptr;
            sessionId = ptr[1];

            // readPosition is 0 after an acquire, so it equals readLength only when the peer's
            // block held exactly eight bytes.
            readPosition += handshakeSize;
            if (readPosition != readLength)
                throw Exceptions.BrokenPipe($"Handshake failed because received {readLength} bytes while expected {handshakeSize} bytes.");

            ReleaseReadBlock();
        }

        /// <summary>
        /// Writes the tag and id into block 0 of the write ring and pushes them as one eight-byte
        /// block; it assumes no bytes were pending.
        /// </summary>
        unsafe void UnsafeWriteHandshakeAndPush(uint handshake, int sessionId)
        {
            var pBuffer = (byte*)mmfPointer;
            var ptr = (int*)(pBuffer + writeBlocksOffset);

            *ptr = (int)handshake;
            ptr[1] = sessionId;
            writePosition += 8;

            PushWriteBlock();
        }

        public override long Seek(long offset, SeekOrigin origin) => throw Exceptions.SeekingIsNotSupported();

        public override void SetLength(long value) => throw Exceptions.SeekingIsNotSupported();

        /// <summary>
        /// Rounds up to a multiple of 8: 13 gives (12 &amp; -8) + 8 = 16, 16 stays 16, and 0 stays
        /// 0.
        /// </summary>
        internal static void AlignOffset8(ref int offset) => offset = (offset - 1 & -8) + 8;

        /// <summary>Reset the internal states.</summary>
        /// <remarks>This method is for test use.</remarks>
        internal void Reset(bool onDispose = false)
        {
            if (IsHost)
                ResetHost(onDispose);
            else
                ResetClient();
        }

        internal void TestClearSharedState() => ClearSharedState();

        #region private

        /// <summary>
        /// Closes both buffers and rewinds only the local cursors; the shared lengths are left as
        /// they are.
        /// </summary>
        void ResetClient()
        {
            if (IsHost)
                throw Exceptions.CorruptedInternalState("Only client is allowed to enter.");

            EnsureNotDisposed();

            CloseBuffers();

            readBlockIndex = BlockIndex.Zero;
            writeBlockIndex = BlockIndex.Zero;
            readPosition = 0;
            writePosition = 0;
            readLength = -1;
        }

        /// <summary>
        /// After closing, a non-dispose reset spins with no timeout until the write buffer reads as
        /// closed, then rewinds the cursors and clears the shared slots.
        /// </summary>
        void ResetHost(bool onDispose)
        {
            if (!IsHost)
                throw Exceptions.CorruptedInternalState("Only host is allowed to enter.");

            EnsureNotDisposed();

            CloseBuffers();

            if (onDispose)
                return;

            WaitUntilWriteBufferIsClosed();

            readBlockIndex = BlockIndex.Zero;
            writeBlockIndex = BlockIndex.Zero;
            readPosition = 0;
            writePosition = 0;
            readLength = -1;

            ClearSharedState();
        }

        void ClearSharedState()
        {
            UnsafeClearBufferStatuses();
            UnsafeClearReadBlockLengths();
            UnsafeClearWriteBlockLengths();
            UnsafeClearHandshakeBlocks();
        }

        /// <summary>
        /// Pending bytes are pushed without throwing while the write buffer is open. A zero length
        /// is then published, which the peer's reader treats as end of stream, and finally the read
        /// side is closed.
        /// </summary>
        void CloseBuffers()
        {
            if (!UnsafeIsWriteBufferClosed())
                PushWriteBlock(true);
            UnsafePushWriteBlockLength(0);
            UnsafeCloseReadBuffer();
        }

        void WaitUntilWriteBufferIsClosed()
        {
            while (!UnsafeIsWriteBufferClosed())
            {
                Thread.Yield();
                Thread.MemoryBarrier();
            }
        }

        /// <summary>
        /// Wraps around the ring: with blockCount 4, slot 3 is followed by slot 0.
        /// </summary>
        BlockIndex Next(BlockIndex index) => new BlockIndex((index.Value + 1) % header.blockCount);

        void Next(ref BlockIndex index) => index = Next(index);

        void AcquireReadBlock(out bool isEndOfStream) => TryAcquireReadBlock(-1, out isEndOfStream);

        /// <summary>
        /// A negative length means the slot is empty, 0 means end of stream, and a positive value
        /// is the byte count. The slot is checked once, then pulled, then polled over 1000 yields,
        /// and finally awaited on readSignal with growing sleeps. A timeout of -1 waits forever.
        /// </summary>
        bool TryAcquireReadBlock(int timeoutInMs, out bool isEndOfStream)
        {
            if (readPosition < readLength)
            {
                isEndOfStream = false;
                return true;
            }

            readLength = UnsafeGetReadBlockLength();
            if (readLength >= 0)
            {
                isEndOfStream = readLength == 0;
                return true;
            }

            readLength = UnsafePullReadBlockLength();
            if (readLength >= 0)
            {
                isEndOfStream = readLength == 0;
                return true;
            }

            for (var i = 0; i < 1000; ++i)
            {
                // Yield before waiting readSignal.
                Thread.Yield();

                readLength = UnsafePullReadBlockLength();
                if (readLength >= 0)
                {
                    isEndOfStream = readLength == 0;
                    return true;
                }
            }

            // To avoid integer overflow, use long.
            var endOfWaitTime = timeoutInMs >= 0 ? DateTime.UtcNow.Ticks + TimeSpan.TicksPerMillisecond * timeoutInMs : long.MaxValue;

            for (var round = 0; ; round++)
            {
                if (timeoutInMs >= 0)
                {
                    if (DateTime.UtcNow.Ticks > endOfWaitTime)
                    {
                        isEndOfStream = true;
                        return false;
                    }
                }

                // With a repeat of 10, rounds 0 to 9 wait 0 ms, rounds 10 to 19 wait 1 ms, and
                // round 120 onward waits 144 ms.
                var sleepTimeInMs = GetSleepTime(round, 10);
                // The wait result is ignored because the length slot is re-read anyway; a missed
                // signal costs at most one sleep period.
                readSignal.WaitOne(sleepTimeInMs);

                readLength = UnsafePullReadBlockLength();
                if (readLength >= 0)
                {
                    isEndOfStream = readLength == 0;
                    return true;
                }
            }
        }

        static int GetSleepTime(int round, int repeatCount = 1)
        {
            if (repeatCount < 1)
                repeatCount = 1;
            // For example, round 25 with repeat 10 gives i = 2, which selects 1 ms. A negative
            // round uses the last entry.
            var i = round / repeatCount;
            if (i >= SleepTimesInMilliseconds.Length || i < 0)
                i = SleepTimesInMilliseconds.Length - 1;
            return SleepTimesInMilliseconds[i];
        }

        /// <summary>
        /// Resetting the shared length frees the slot so the writer can refill it; force skips the
        /// check for unread bytes.
        /// </summary>
        void ReleaseReadBlock(bool force = false)
        {
            if (!force && readPosition < readLength)
                throw Exceptions.CorruptedInternalState("The released block is not empty.");

            UnsafeResetReadBlockLength();

            Next(ref readBlockIndex);
            readPosition = 0;
            readLength = -1;
        }

        /// <summary>
        /// Publishes writePosition as the current block's length. Before moving on, it waits while
        /// the next slot still holds an unread positive length. If the write buffer closes during
        /// that wait, it throws, or with noThrow returns without advancing.
        /// </summary>
        void PushWriteBlock(bool noThrow = false)
        {
            // This method may be called on dispose.
            // Do not call EnsureNotDisposed().

            if (writePosition == 0)
                return;

            UnsafePushWriteBlockLength(writePosition);

            var nextWriteBlockIndex = Next(writeBlockIndex);

            // A plain read comes first; the slot is pulled repeatedly only when it looks occupied.
            var lengthInBuffer = UnsafeGetWriteBlockLength(nextWriteBlockIndex);
            if (lengthInBuffer > 0)
            {
                lengthInBuffer = UnsafePullWriteBlockLength(nextWriteBlockIndex);
                while (lengthInBuffer > 0)
                {
                    if (UnsafeIsWriteBufferClosed())
                    {
                        if (noThrow)
                            return;
                        throw Exceptions.BrokenPipe("The pipe has been disconnected.");
                    }

                    Thread.Yield();
                    lengthInBuffer = UnsafePullWriteBlockLength(nextWriteBlockIndex);
                }
            }

            // A zero in the slot about to be written is rejected as corrupted state rather than
            // overwritten.
            if (lengthInBuffer == 0)
                throw Exceptions.CorruptedInternalState("PushWriteBlock: length == 0");

            Next(ref writeBlockIndex);
            writePosition = 0;
        }

        void EnsureNotDisposed()
        {
            if (IsDisposed)
                throw Exceptions.ObjectDisposed(this);
        }

        void EnsureReadLengthInRange()
        {
            if (readLength > header.blockSize)
                throw Exceptions.CorruptedInternalState($"Block length {readLength} exceeds block size {header.blockSize}.");
        }

        unsafe int UnsafeGetReadBlockLength()
        {
            var pBuffer = (byte*)mmfPointer;
            var pLength = (int*)(pBuffer + readBlockLengthsOffset);
            // The index comes from the local ring cursor, which Next keeps below blockCount.
            return pLength[(int)readBlockIndex];
        }

        unsafe int UnsafeGetWriteBlockLength(BlockIndex index)
        {
            var pBuffer = (byte*)mmfPointer;
            var pLength = (int*)(pBuffer + writeBlockLengthsOffset);
            return pLength[(int)index];
        }

        unsafe void UnsafeClearReadBlockLengths()
        {
            var startAddress = (byte*)mmfPointer;
            // Filling with 0xFE bytes makes each int 0xFEFEFEFE, a negative value, which readers
            // treat as an empty slot.
            UnsafeFill(startAddress + readBlockLengthsOffset, 0xFE, (uint)(header.blockCount * sizeof(int)));
        }

        unsafe void UnsafeClearWriteBlockLengths()
        {
            var startAddress = (byte*)mmfPointer;
            UnsafeFill(startAddress + writeBlockLengthsOffset, 0xFE, (uint)(header.blockCount * sizeof(int)));
        }

        /// <summary>
        /// Keeps the high 16 bits of the first int in each ring's block 0 and replaces the low 16
        /// bits. The new low half differs from both tags' low halves, so a stale handshake cannot
        /// match.
        /// </summary>
        unsafe void UnsafeClearHandshakeBlocks()
        {
            var pBuffer = (byte*)mmfPointer;
            var pHandshakeBlockA = (int*)(pBuffer + readBlocksOffset);
            var pHandshakeBlockB = (int*)(pBuffer + writeBlocksOffset);

            *pHandshakeBlockA = (int)((0xADBA | *pHandshakeBlockA & 0xFFFF_0000));
            *pHandshakeBlockB = (int)((0xADBA | *pHandshakeBlockB & 0xFFFF_0000));
        }

        /// <summary>
        /// For lengths of 16 or more, it writes eight bytes one at a time and then repeats that
        /// eight-byte pattern as longs. For length 20 that is 8 bytes, one long and 4 tail bytes.
        /// </summary>
        unsafe void UnsafeFill(byte* startAddress, byte value, uint length)
        {
            var pCurrent = startAddress;

            if (length >= 16)
            {
                for (var i = 0; i < 8; ++i)
                    *pCurrent++ = value;
                length -= 8;

                var src = (long*)startAddress;
                var tar = (long*)pCurrent;
                for (; length >= 8; length -= 8)
                    *tar++ = *src;

                pCurrent = (byte*)tar;
            }

            while (length > 0)
            {
                *pCurrent++ = value;
                --length;
            }
        }
        #endregion
    }
}
