namespace DotNetKit.Env
{
    /// <summary>
    /// Additional interop types that go beyond Tekla.Environment,Api.Client dailies can have more releases and packages to download
    /// </summary>
    public enum AtcEnvironment
    {
        /// <summary>
        /// Target service environment. PRODUCTION is the default value.
        /// </summary>
        PRODUCTION,
        STAGING,
        DEVELOPMENT
    }
}
