namespace DotNetKit
{
    /// <summary>
    /// Build channel of the installed product. INVALID is the default value.
    /// </summary>
    public enum TsBuildVersionType
    {
        INVALID,
        DAILY,
        BETA_VERSION,
        TESTPACKAGE_VERSION,
        /// <summary>
        /// Customer service pack, release product or RC
        /// </summary>
        RC_SP_FINAL_VERSION
    }
}
