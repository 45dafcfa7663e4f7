/*
 * Backslashes on both sides make Features match only a whole Windows path segment.
 */
namespace DotNetKit
{
    public static class ExclusionFolders
    {
        public const string Features = "\\Features\\";
    }
}
