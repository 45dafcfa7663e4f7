/*
 * Immutable start and length pair; ranges from CacheLineMemory are measured in bytes and are used
 * by SpanExtensions for slicing.
 */
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace Brimeto.Remoting.Memory
{
    [DebuggerDisplay("{DebuggerDisplay, nq}")]
    public readonly struct MemoryRange
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public MemoryRange(int start, int length)
        {
            Start = start;
            Length = length;
        }

        public int Start { get; }

        public int Length { get; }

        string DebuggerDisplay => $"Start = {Start}, Length = {Length}";
    }
}
