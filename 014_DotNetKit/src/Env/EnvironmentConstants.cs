/*
 * Holds shared constants for the environment code: file names, folder paths and settings keys,
 * plus lookup tables from an account environment, or build type, to service base addresses.
 * AuthEnvFromSettings turns the stored account endpoint setting into an AtcEnvironment. That value
 * then selects entries from the other tables, for example AtcBrimetoCloudMapping when the package
 * client is created. A lookup with a key not in a table throws KeyNotFoundException.
 */
using System;
using System.Collections.Generic;

namespace DotNetKit.Env
{
    public static class EnvironmentConstants
    {
        public const string LauncherPreRoleDefinitions = "launcher.before-role.ini";
        public const string UserIniFile = "user.ini";

        /// <summary>
        /// A relative path with a Windows backslash separator, meant to be combined with a base
        /// folder.
        /// </summary>
        public const string ClassicFirmFolderLocation = @"EnvironmentData\Firm";
        public const string AtcKey = "AccountTeklaCom.EndpointUrl";
        public const string EnvCacheDefFile = "env-cache.json";
        public const string LaucherLicenseKey = "LauncherLicense";
        public const string OnPremKey = "OnPrem";
        public const string TsLicenseKey = "DefaultLicense";
        public const string LaucherLastRoleKey = "LauncherLastRole";
        public const string LauncherLanguageKey = "LauncherLanguage";

        /// <summary>
        /// A format string for DateTime.ToString and ParseExact, with a 24-hour clock and minute
        /// precision.
        /// </summary>
        public const string DateTimeFormat = "yyyy-MM-dd HH:mm";

        public const string ModelSharingSettingsFile = "TeklaStructuresModelSharingSettings.xml";
        public const string ModelSharingServersList = "ModelSharingServersList";
        public const string ModelSharingServerLastSelection = "ModelSharingServerLastSelection";
        public const string ModelSharingLastRevision = "ModelSharingLastRevision";
        public const string ModelSharingLastComment = "ModelSharingLastComment";
        public const string ModelSharingOnPremises = "OnPremises";

        public const string TeklaFirmPackage = "TeklaFirmPackage";
        public const string TeklaFirmPackageOrgName = "TeklaFirmPackageOrgName";

        public const string TeklaPackageType = "TeklaPackageType";

        /// <summary>
        /// Maps a stored endpoint setting to an environment by first trimming any trailing slashes
        /// and then looking it up in AtcMapping. For example, the staging key with a "/" at the end
        /// resolves to STAGING. An empty setting becomes "default", which maps to PRODUCTION.
        /// </summary>
        public static AtcEnvironment AuthEnvFromSettings(string atcFromSettings)
        {
            // When the XAT_FARMI_RUNNING environment variable equals "true", STAGING is returned
            // no matter what the setting holds.
            if (Environment.GetEnvironmentVariable("XAT_FARMI_RUNNING") == "true")
            {
                // If Farmi tests are enabled, we are using STAGE server
                return AtcEnvironment.STAGING;
            }

            if (!string.IsNullOrEmpty(atcFromSettings) && atcFromSettings.EndsWith("/"))
            {
                // TrimEnd removes every trailing slash, not only one.
                atcFromSettings = atcFromSettings.TrimEnd('/');
            }

            if (string.IsNullOrEmpty(atcFromSettings))
            {
                atcFromSettings = "default";
            }

            // A non-empty setting must match a key exactly, including case. Any other value throws
            // KeyNotFoundException.
            return AtcMapping[atcFromSettings];
        }

        /// <summary>
        /// Has four keys. Both "default" and the production endpoint map to PRODUCTION.
        /// </summary>
        public static readonly IReadOnlyDictionary<string, AtcEnvironment> AtcMapping = new Dictionary<string, AtcEnvironment>()
        {
            { "default", AtcEnvironment.PRODUCTION},
            { "https://api.account.dev.tekla.com", AtcEnvironment.DEVELOPMENT },
            { "https://account.stg.tekla.com", AtcEnvironment.STAGING },
            { "https://account.tekla.com", AtcEnvironment.PRODUCTION }
        };

        /// <summary>
        /// DEVELOPMENT and STAGING share the same tracking address, and PRODUCTION has its own.
        /// </summary>
        public static readonly IReadOnlyDictionary<AtcEnvironment, string> AtcBrimetoTrackingMapping = new Dictionary<AtcEnvironment, string>()
        {
            { AtcEnvironment.DEVELOPMENT, "https://tracking.stg.vendor.example" },
            { AtcEnvironment.STAGING, "https://tracking.stg.vendor.example" },
            { AtcEnvironment.PRODUCTION, "https://tracking.vendor.example" }
        };

        /// <summary>
        /// Chosen by InstallEnvironmentAsync as the package client's base address. Each of the
        /// three environments has a different address.
        /// </summary>
        public static readonly IReadOnlyDictionary<AtcEnvironment, string> AtcBrimetoCloudMapping = new Dictionary<AtcEnvironment, string>()
        {
            { AtcEnvironment.DEVELOPMENT, "https://cloud.dev.api.vendorcloud.example/product/environments/v1" },
            { AtcEnvironment.STAGING, "https://cloud.stage.api.vendorcloud.example/product/environments/v1" },
            { AtcEnvironment.PRODUCTION, "https://cloud.api.vendor.example/product/environments/v1" }
        };

        /// <summary>
        /// DEVELOPMENT and STAGING share one portal address, and PRODUCTION has its own.
        /// </summary>
        public static readonly IReadOnlyDictionary<AtcEnvironment, string> PortalCreatorMapping = new Dictionary<AtcEnvironment, string>()
        {
            { AtcEnvironment.DEVELOPMENT, "https://project-settings-portal-dev.vendor-cdn.example" },
            { AtcEnvironment.STAGING, "https://project-settings-portal-dev.vendor-cdn.example" },
            { AtcEnvironment.PRODUCTION, "https://project-settings-portal-prod.vendor-cdn.example" }
        };

        /// <summary>
        /// DEVELOPMENT and STAGING share the test model sharing address, and PRODUCTION has its
        /// own.
        /// </summary>
        public static readonly IReadOnlyDictionary<AtcEnvironment, string> ModelSharingApiMapping = new Dictionary<AtcEnvironment, string>()
        {
            { AtcEnvironment.DEVELOPMENT, "https://tmss-test-eu.modelsharing.example" },
            { AtcEnvironment.STAGING, "https://tmss-test-eu.modelsharing.example" },
            { AtcEnvironment.PRODUCTION, "https://tmss-eu.modelsharing.example" }
        };

        /// <summary>
        /// Keyed by build type, not by account environment. DAILY builds get the staging frontend,
        /// and the other four types get the production one.
        /// </summary>
        public static readonly IReadOnlyDictionary<TsBuildVersionType, string> FrontendUiMapping = new Dictionary<TsBuildVersionType, string>()
        {
            { TsBuildVersionType.RC_SP_FINAL_VERSION, "https://launcher-frontend-prod.vendor-cdn.example"  },
            { TsBuildVersionType.TESTPACKAGE_VERSION, "https://launcher-frontend-prod.vendor-cdn.example"  },
            { TsBuildVersionType.BETA_VERSION, "https://launcher-frontend-prod.vendor-cdn.example"  },
            { TsBuildVersionType.DAILY, "https://launcher-frontend-stg.vendor-cdn.example"  },
            { TsBuildVersionType.INVALID, "https://launcher-frontend-prod.vendor-cdn.example" }
        };
    }
}
