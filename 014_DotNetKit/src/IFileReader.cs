/*
 * Supplies text lines, from the reader's own source or a named path.
 */
namespace DotNetKit
{
    public interface IFileReader
    {
        string[] Lines();
        string[] Lines(string filePath);
    }
}
