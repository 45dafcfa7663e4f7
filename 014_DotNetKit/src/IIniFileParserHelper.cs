/*
 * Reads one ini property by key; the patcher splits results on semicolons.
 */
namespace DotNetKit
{
    public interface IIniFileParserHelper
    {
        string ReadProperty(string key);
    }
}
