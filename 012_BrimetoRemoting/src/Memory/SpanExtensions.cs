/*
 * Helpers that slice spans by a MemoryRange and view byte spans as typed values or spans via
 * MemoryMarshal.Cast. The ref-returning helpers let callers read or write a value in place through
 * a byte region.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Brimeto.Remoting.Memory
{
    internal static class SpanExtensions
    {
        public static ref T AsRef<T>(this Span<byte> @this) where T : struct
        {
            // Throws if the span is shorter than one T, because the cast span is then empty.
            return ref MemoryMarshal.Cast<byte, T>(@this)[0];
        }

        public static ref T AsRef<T>(this Span<T> @this, MemoryRange region)
        {
            // Here the region counts T elements, not bytes, because the span is already typed.
            return ref @this.Slice(region)[0];
        }

        public static ref T AsRef<T>(this Span<byte> @this, MemoryRange region) where T : struct
        {
            return ref @this.Slice<byte, T>(region)[0];
        }

        public static Span<T> Slice<T>(this Span<T> @this, MemoryRange region)
        {
            return @this.Slice(region.Start, region.Length);
        }

        public static ReadOnlySpan<T> Slice<T>(this ReadOnlySpan<T> @this, MemoryRange region)
        {
            return @this.Slice(region.Start, region.Length);
        }

        /// <summary>
        /// The byte region is cut first and then cast. A length that is not a multiple of sizeof(T)
        /// drops the remainder, so 10 bytes viewed as int gives 2 elements.
        /// </summary>
        public static Span<T> Slice<T>(this Span<byte> @this, MemoryRange region) where T : struct
        {
            return MemoryMarshal.Cast<byte, T>(@this.Slice(region.Start, region.Length));
        }

        public static ReadOnlySpan<T> Slice<T>(this ReadOnlySpan<byte> @this, MemoryRange region) where T : struct
        {
            return MemoryMarshal.Cast<byte, T>(@this.Slice(region.Start, region.Length));
        }

        /// <summary>
        /// Start and length count TFrom elements; the result's length is rounded down to whole TTo
        /// elements.
        /// </summary>
        public static Span<TTo> Slice<TFrom, TTo>(this Span<TFrom> @this, MemoryRange region)
            where TFrom : struct where TTo : struct
        {
            return MemoryMarshal.Cast<TFrom, TTo>(@this.Slice(region.Start, region.Length));
        }

        public static ReadOnlySpan<TTo> Slice<TFrom, TTo>(this ReadOnlySpan<TFrom> @this, MemoryRange region)
            where TFrom : struct where TTo : struct
        {
            return MemoryMarshal.Cast<TFrom, TTo>(@this.Slice(region.Start, region.Length));
        }
    }
}
