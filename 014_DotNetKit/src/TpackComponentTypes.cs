/*
 * Lists the component type names as constants, and each value swaps the Tpack prefix for Tekla.
 */
namespace DotNetKit;

public static class TpackComponentTypes
{
    public const string TpackPluginForm = "TeklaPluginForm";
    public const string TpackPlugin = "TeklaPlugin";
    /// <summary>
    /// The translation, bitmap and attribute values also gain a File suffix, for example
    /// TeklaTranslationFile.
    /// </summary>
    public const string TpackTranslation = "TeklaTranslationFile";
    public const string TpackBitmap = "TeklaBitmapFile";
    public const string TpackAttribute = "TeklaAttributeFile";
    public const string TpackAdditionalSearchPath = "TeklaAdditionalSearchPath";
    public const string TpackObjectDimensioningPlugin = "TeklaObjectDimensioningPlugin";
    public const string TpackDrawingPresentationPlugin = "TeklaDrawingPresentationPlugin";
    public const string TpackCustomPropertyPlugin = "TeklaCustomPropertyPlugin";
}
