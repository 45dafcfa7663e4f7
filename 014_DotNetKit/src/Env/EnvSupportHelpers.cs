/*
 * Prepares a model's environment and writes the startup ini file. PrepareEnvironment runs the
 * steps in a fixed order, because each step needs the one before it. First ReadModelInformation
 * reads the environment name, id and version from the model's XML file. InstallEnvironmentAsync
 * then deploys that environment and loads its roles, and GetRole picks one of those roles. Last,
 * InitIniFile or InitHeadlessIniFile patches the bin folder's base ini with that role and writes
 * the result. One TeklaSettingsProvider is shared by all steps and supplies the settings, folders
 * and version used along the way.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using Tekla.Environment.Api.Client;

namespace DotNetKit.Env
{
    public static class EnvSupportHelpers
    {
        /// <summary>
        /// Prepares the environment of the model and writes the startup ini file with core engine registry
        /// </summary>
        public static void PrepareEnvironment(string modelPath, TeklaLicense licenseToUse,string roleName, string brimetoIdToken, bool headless = true)
        {
            // This provider is shared by the localizer, the install, the role lookup and the path
            // steps below, so all of them read the same settings.
            var settingsHelper = new TeklaSettingsProvider();

            var localizer = new Localizer(settingsHelper, EnvironmentConstants.LauncherLanguageKey);
            // The Tuple is deconstructed into three strings. The model folder must contain the
            // environment info file, or ReadModelInformation throws.
            var (modelEnv, modelEnvId, modelEnvVersion) = ReadModelInformation(modelPath);

            // The async install is waited on synchronously. GetAwaiter().GetResult() rethrows the
            // original exception rather than wrapping it in an AggregateException. LoggerPublisher
            // sends the install progress to the console.
            var teklaEnv = InstallEnvironmentAsync(modelEnv, modelEnvId, modelEnvVersion, brimetoIdToken, settingsHelper, new LoggerPublisher()).GetAwaiter().GetResult();

            // roleName is tried first, then the last role stored in settings; GetRole throws when
            // neither is found.
            var environmentRole = GetRole(settingsHelper, teklaEnv, roleName);

            var binDir = CommonInteropData.GetBinDir();
            // The ini goes under XS_RUNPATH in a subfolder named after the settings version. For
            // example, run path R and version V give R\V\teklastructuresheadless.ini.
            // CreateDirectory does nothing if the folder already exists.
            var runPath = settingsHelper.ReadAdvancedOption("XS_RUNPATH");
            var env_version = settingsHelper.GetVersion();
            string xs_runpath_fixed = Path.Combine(runPath, env_version);
            Directory.CreateDirectory(xs_runpath_fixed);
            var iniFileToWrite = Path.Combine(xs_runpath_fixed, "teklastructuresheadless.ini");

            var tsEnvironmentDataFolder = settingsHelper.GetDefaultDataDirFolder();
            // Extra user settings are read from the UserSettings subfolder of the user data
            // folder.
            var tsExtraUserSettingsDataFolder = Path.Combine(settingsHelper.GetUserDataFolder(), "UserSettings");

            // Both branches write the same file path. Only the headless branch appends extra
            // settings and registers the file with CommonInteropData.
            if (headless)
            {
                InitHeadlessIniFile(localizer, licenseToUse, teklaEnv, 
                environmentRole, tsExtraUserSettingsDataFolder, 
                binDir, runPath, iniFileToWrite, tsEnvironmentDataFolder
                );
            }
            else
            {
                InitIniFile(localizer, licenseToUse, teklaEnv, 
                environmentRole, tsExtraUserSettingsDataFolder, 
                binDir, runPath, iniFileToWrite, tsEnvironmentDataFolder
                );
            }
        }

        /// <summary>
        /// Creates the default user config file with all Core Engine registry
        /// </summary>
        public static void InitIniFile(
            ILocalizer localizer, 
            TeklaLicense licenseToUse, 
            TeklaDeployedEnvironment teklaDepenv,
            TeklaRole role,
            string userIniSettingsFolder,
            string binDir,
            string runPath,
            string iniFileToWrite,
            string envBaseDir
            )
        {
            // The localizer is checked first because its current language is passed to the
            // patcher.
            if (localizer == null)
                throw new ArgumentNullException(nameof(localizer));

            // The patcher starts from TeklaStructures.ini in the bin folder and adds the
            // environment, license and role configuration. Only the first element of the returned
            // tuple is written here.
            var (tsIniFile, extraRegistryInfo, _) = TeklaStructuresIniPatcher
            .CreateABypassInitWithFullRoleAndConfiguration(
                Path.Combine(binDir, "TeklaStructures.ini"), envBaseDir, runPath, binDir, userIniSettingsFolder, localizer.GetCurrentLanguage(),
                 teklaDepenv, licenseToUse, role);

            // The lines are joined with CRLF and no trailing newline, and any existing file is
            // overwritten. Aggregate without a seed throws if the patcher returns no lines.
            File.WriteAllText(iniFileToWrite, tsIniFile.Aggregate((a, b) => a + "\r\n" + b));

        }

        /// <summary>
        /// Creates the default user config file with all Core Engine registry
        /// Headless types only
        /// </summary>
        public static void InitHeadlessIniFile(
            ILocalizer localizer, 
            TeklaLicense licenseToUse, 
            TeklaDeployedEnvironment teklaDepenv,
            TeklaRole role,
            string userIniSettingsFolder,
            string binDir,
            string runPath,
            string headlesInifile,
            string envBaseDir,
            bool trackEnvVersion = true
            )
        {
            if (localizer == null)
                throw new ArgumentNullException(nameof(localizer));

            // The base ini shipped in the bin folder is the template that the patcher extends.
            var teklaBaseDefIni = Path.Combine(binDir, "TeklaStructures.ini");

            var (tsIniFile, details,_) = TeklaStructuresIniPatcher
            .CreateABypassInitWithFullRoleAndConfiguration(
                    teklaBaseDefIni, envBaseDir, runPath, binDir, userIniSettingsFolder, localizer.GetCurrentLanguage(),
                    teklaDepenv, licenseToUse, role
                );

            // These set lines are appended after every patched line, so they come last in the
            // written file. XS_SHARING_TEMP is written as the literal text %TEMP%.
            tsIniFile.Add("set XS_DISABLE_DOTNET_FEATURES=false");
            tsIniFile.Add("set XS_LOG_LEVEL=WARNING");
            tsIniFile.Add("set XS_MAX_ASSERT_NUMBER=0");
            tsIniFile.Add("set XST_ERROR_LOG_CLOSE_AFTER_EACH_WRITE=true");
            tsIniFile.Add("set XS_SHARING_TEMP=%TEMP%");

            File.WriteAllText(headlesInifile, tsIniFile.Aggregate((a, b) => a + "\r\n" + b));

            // The file is registered only after it has been written, so the registered path names
            // a file that exists.
            CommonInteropData.SetTeklaStructuresInitFile(headlesInifile);
        }

        /// <summary>
        /// Retrieve the role to be run in 
        /// TS / TSR / TBC
        /// 1) User specified role
        /// 2) Last used role
        /// </summary>
        public static TeklaRole GetRole(TeklaSettingsProvider settingsHelper, TeklaDeployedEnvironment environment, string? userDefinedRole)
        {
            // Both arguments are required: the provider supplies the last-role fallback and the
            // environment supplies the role list.
            if (settingsHelper == null || environment == null)
                throw new ArgumentNullException(nameof(settingsHelper));

            // With no roles available, a named role is an error, while an empty name yields null
            // and the caller gets no role.
            if (!environment.Roles.Any() && !string.IsNullOrEmpty(userDefinedRole))
            {
                throw new EnvException($"Role {userDefinedRole} => Not found Available.");
            }
            else if (!environment.Roles.Any() && string.IsNullOrEmpty(userDefinedRole))
            {
                return null;
            }

            // Prefer the role the user specified if it's avaible
            var environmentRole = environment.Roles.FirstOrDefault(x => x.RoleName != null &&  x.RoleName.Equals(userDefinedRole));
            if (environmentRole != null)
                return environmentRole;

            // Prefer the role the user selected before.
            var lastRole = settingsHelper.ReadSetting(EnvironmentConstants.LaucherLastRoleKey, "");
            environmentRole = environment.Roles.FirstOrDefault(x => x.RoleName != null && x.RoleName.Equals( lastRole));
            if (environmentRole != null)
                return environmentRole;

            throw new EnvException($"Role {userDefinedRole} => Not defined.");

        }


        /// <summary>
        /// Install environment,
        /// if a session token is available , it will download the required packages too
        /// </summary>
        /// <returns> Deployed Environment </returns>
        public static async Task<TeklaDeployedEnvironment> InstallEnvironmentAsync(string envName, string envId, string version, string brimetoIdToken, ITeklaSettings settingsHelper, Microsoft.Extensions.Logging.ILogger logger)
        {
            if (settingsHelper == null)
                throw new ArgumentNullException(nameof(settingsHelper));

            // The descriptor is always built as an official environment, whatever type the model
            // used.
            var environment = new TeklaDeployedEnvironment(envName, envId, version, VersionedBlobType.TeklaOfficialEnvironment);

            // The account endpoint stored in settings chooses the cloud base address for packages.
            // Downloads are cached on disk in the environment data cache folder.
            AtcEnvironment env_ = EnvironmentConstants.AuthEnvFromSettings(settingsHelper.ReadSetting(EnvironmentConstants.AtcKey, string.Empty));
            var packageClient = new PackageClient(EnvironmentConstants.AtcBrimetoCloudMapping[env_], new DiskCacheManager(settingsHelper.GetEnvironmentCacheEnvDataFolder()));

            //Create default folders
            Directory.CreateDirectory(settingsHelper.GetEnvironmentCacheExtDataFolder());
            Directory.CreateDirectory(settingsHelper.GetEnvironmentCacheEnvDataFolder());

            Directory.CreateDirectory(settingsHelper.GetEnvsFolder());



            // On success the environment's roles are read from its deployment folder before it is
            // returned. A failed install returns null.
            if (await TeklaEnvDeploymentHelper.InstallEnvironmentAsync(environment,
                                                                        version,
                                                                        settingsHelper.GetEnvsFolder(),
                                                                        CommonInteropData.GetBinDir(),
                                                                        logger, packageClient, brimetoIdToken))
            {
                TeklaEnvDeploymentHelper.ReadRoles(environment);
                return environment;
            }

            return null;
        }

        /// <summary>
        /// Returns null if the model folder does not exist. If the folder exists but the info file
        /// is missing, its root is not TeklaStructuresModels or it has no Model element, a
        /// FileNotFoundException is thrown. Only the first Model element is read.
        /// </summary>
        public static Tuple<string, string, string> ReadModelInformation(string modelFolder)
        {
            if (!Directory.Exists(modelFolder))
            {
                return null;
            }

            string model_with_env_info_filepath = Path.Combine(modelFolder, "TeklaStructuresModelWithEnvInfo.xml");
            if (!File.Exists(model_with_env_info_filepath))
            {
                throw new FileNotFoundException($"The file {model_with_env_info_filepath} does not exist. Will not read any info");
            }
            // XDocument.Parse throws on malformed XML, before any of the root checks run.
            var xDocument = XDocument.Parse(File.ReadAllText(model_with_env_info_filepath));
            var xElement = xDocument.Root;
            if (xElement == null || xElement.Name != "TeklaStructuresModels")
            {
                throw new FileNotFoundException($"The file {model_with_env_info_filepath} contains an unexpected root element. Will not read any info");
            }
            var modelElement = xElement.Element("Model");
            if (modelElement == null)
            {
                throw new FileNotFoundException($"The file {model_with_env_info_filepath} doesnt contain model info");
            }

            // A missing child element gives an empty string, not null.
            var environment = ReadElementFromDoc(modelElement, "Environment");
            var environmentId = ReadElementFromDoc(modelElement, "EnvironmentId");
            var environmentVersion = ReadElementFromDoc(modelElement, "EnvironmentVersion");

            return new Tuple<string, string, string>(environment, environmentId, environmentVersion);
        }

        private static string ReadElementFromDoc(XContainer modelElement, string id)
        {
            var sEnv = modelElement.Element(id);
            // Only control characters are trimmed from both ends. For example, "\n\tEnv\r\n"
            // becomes "Env", but a leading space would stay because space is character 32.
            var v = sEnv != null ? sEnv.Value.Trim(invalidChars) : string.Empty;
            return v;
        }

        /// <summary>
        /// Characters 0 through 31, the control characters used by ReadElementFromDoc when
        /// trimming.
        /// </summary>
        private static readonly char[] invalidChars = Enumerable.Range(0, 32).Select(i => (char)i).ToArray();
    }
}
