/*
 * Gathers the string names of model, environment, project, Tekla version and regional-format
 * properties as constants, so every caller spells each name the same way.
 */
namespace DotNetKit;

public static class ModelEnvGlobalProperties
{
    public const string TrackingSessionId = "TrackingSessionId";
    public const string TsepSharedDefinition = "TsepSharedDefinition";
    public const string ProjectDataDefinition = "ProjectDataDefinition";
    public const string EnvironmentName = "Environment";
    public const string EnvironmentId = "EnvironmentId";
    /// <summary>
    /// The value is not the constant's name: ModelId is just Id, and in the same way
    /// EnvironmentName is Environment and ModelName is Name.
    /// </summary>
    public const string ModelId = "Id";
    public const string EnvironmentVersion = "EnvironmentVersion";
    public const string LicenseName = "LicenseName";
    public const string OrganizationName = "OrganizationName";
    public const string RoleName = "RoleName";
    public const string RoleId = "RoleId";
    public const string ModelTags = "Tags";

    /// <summary>
    /// The project fields carry a Project prefix in both the constant and its value.
    /// </summary>
    public const string ProjectNumber = "ProjectNumber";
    public const string ProjectName = "ProjectName";
    public const string ProjectBuilder = "ProjectBuilder";
    public const string ProjectObject = "ProjectObject";
    public const string ProjectLocation = "ProjectLocation";
    public const string ProjectAddress = "ProjectAddress";
    public const string ProjectPostalBox = "ProjectPostalBox";
    public const string ProjectTown = "ProjectTown";
    public const string ProjectRegion = "ProjectRegion";
    public const string ProjectPostalCode = "ProjectPostalCode";
    public const string ProjectCountry = "ProjectCountry";
    public const string ProjectStartDate = "ProjectStartDate";
    public const string ProjectEndDate = "ProjectEndDate";
    public const string ProjectInfo1 = "ProjectInfo1";
    public const string ProjectInfo2 = "ProjectInfo2";
    public const string ProjectGuid = "ProjectGuid";
    
    public const string ModelName = "Name";
    public const string Designer = "Designer";
    public const string ModelDescription = "Description";
    public const string ProjectDescription = "ProjectDescription";
    public const string ModelGuid = "Guid";
    /// <summary>
    /// Two version names sit side by side: TeklaProductVersionLabel holds Version and
    /// TeklaProductVersion holds ProductVersion, so they are different names.
    /// </summary>
    public const string TeklaProductVersionLabel = "Version";
    public const string TeklaProductVersion = "ProductVersion";
    /// <summary>
    /// The database version name keeps the full TeklaStructuresDatabaseVersion spelling.
    /// </summary>
    public const string ModelDatabaseVersion = "TeklaStructuresDatabaseVersion";
    public const string TeklaRegionalSettings = "RegionalSettings";
    public const string TeklaSystemLocale = "SystemLocale";
    public const string Utf8BetaEnabled = "Utf8BetaEnabled";
    public const string TimeFormatLong = "TimeFormatLong";
    public const string TimeFormatShort = "TimeFormatShort";
    public const string DateFormatShort = "DateFormatShort";
    public const string DateFormatLong = "DateFormatLong";
    public const string FirstDayOfWeek = "FirstDayOfWeek";
    /// <summary>
    /// Unlike its neighbours, this value is a file name with an .xml extension rather than a
    /// property name.
    /// </summary>
    public const string ModelXmlFileName = "TeklaStructuresModel.xml";
    public const string LastOpened = "LastOpened";
    public const string LastModified = "LastModified";
    /// <summary>
    /// These three values are written in upper case with underscores, the same form as XS_SYSTEM in
    /// the set lines that the ini patcher writes.
    /// </summary>
    public const string XsProject = "XS_PROJECT";
    public const string XsFirm = "XS_FIRM";
    public const string XsSystem = "XS_SYSTEM";
    public const string IsTemplate = "IsTemplate";
    public const string Template = "Template";
    /// <summary>
    /// BrimetoConnectId carries the value ConnectedId, not its own name.
    /// </summary>
    public const string BrimetoConnectId = "ConnectedId";
    public const string CloudFirmFolderId = "CloudFirmFolderId";
    public const string CloudFirmFolderVersion = "CloudFirmFolderVersion";
    public const string UseLastVersionOfCloudFirmFolder = "UseLastVersionOfCloudFirmFolder";
}
