namespace DotNetKit.Env
{
    /// <summary>
    /// Kind of a downloaded or local bundle. LegacyEnvironment controls whether deployment folders
    /// are created and whether the bypass merge runs.
    /// </summary>
    public enum VersionedBlobType
    {
        /// <summary>
        /// Standard env or version env from TEDD
        /// </summary>
        TeklaOfficialEnvironment,
        /// <summary>
        /// common files from teklaofficial tedd like common_x64_text with common files only
        /// </summary>
        CommonFile,
        /// <summary>
        /// TSEP custom envs and pkg that don have commonfiles, or are gathered from offline files or left over from online connection
        /// </summary>
        CommonFileCustomerEnvironment,
        /// <summary>
        /// model templates downloaded from UCM 
        /// </summary>
        ModelTemplate,
        /// <summary>
        /// Trial models downloaded from UCM 
        /// </summary>
        TrialModel,
        /// <summary>
        /// Legacy ts environment
        /// </summary>
        LegacyEnvironment,
        /// <summary>
        /// custom local environment
        /// </summary>
        OffLineEnvironment,
        /// <summary>
        /// No remarks are given for these three; they are treated like any other value that is not
        /// legacy.
        /// </summary>
        ClassicEnvironment,
        ClassicFirmPackage,
        SampleModel
    }
}
