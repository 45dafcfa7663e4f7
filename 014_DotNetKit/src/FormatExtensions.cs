/*
 * Formats strings with the invariant culture, so numbers and dates render the same under any
 * current culture.
 */
namespace DotNetKit
{
    using System.Globalization;

    public static class FormatExtensions
    {
        public static string FormatInvariant(this string format, params object[] data)
        {
            return string.Format(CultureInfo.InvariantCulture, format, data);
        }
    }
}
