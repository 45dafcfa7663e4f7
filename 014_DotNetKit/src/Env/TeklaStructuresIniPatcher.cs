using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using DotNetKit.Env;
using Tekla.Environment.Api.Client;

namespace DotNetKit.Env
{
    /// <summary>
    /// Builds the ini files the launcher hands to the application: the default ini with data
    /// folder, bin folder, license and language fixed up, an optional bypass ini, and a per-run
    /// role ini.
    /// </summary>
    public static class TeklaStructuresIniPatcher
    {
        /// <summary>
        /// Tekla structure default INI file Language (XS_LANGUAGE) value will be replaced by the one the user choose to start Tekla structure. 
        /// The XSDATADIR value will be replaced with the  XsDataDir value. 
        /// </summary>
        /// <param name="defaultInitFile">default ini file from TEDD deployment Environment.DefaultInitFile </param>
        /// <param name="iniFileToWrite">target ini file with tweaks to be written to the disk</param>
        /// <param name="envBaseDir">Environment.BaseDir</param>
        /// <param name="runPath">runpath</param>
        /// <param name="binDir">bindir</param>
        /// <param name="userIniSettingsFolder">where we want to write the Default.ini file</param>
        /// <param name="language">TeklaStructuresLanguages</param>
        /// <param name="environment">TeklaStructuresEnvironments</param>
        /// <param name="license">license to be processed for storing in ini file</param>
        /// <param name="tsepIsolatedEnvDefinitions">(optional) paths that should be add as files from customer from tsep app</param>
        /// <param name="isALegacyEnv">(optional) legacy environment don't require bypass ini</param>
        public static void PatchTsIniFileXsDataDirWithEnvRoleAndLic(string defaultInitFile, string iniFileToWrite, string envBaseDir,
            string runPath, string binDir, string userIniSettingsFolder, TeklaLanguage language, TeklaDeployedEnvironment environment,
            TeklaLicense license, Tekla.Environment.Api.Client.TeklaRole role, Dictionary<string,string> tsepIsolatedEnvDefinitions = null, 
            bool sharingEnvTags = false, string bypassIniFile = "", bool isALegacyEnv = false)
        {
            // The tuple is deconstructed; the third item is the role ini path, or empty when no
            // role ini was written.
            var (initFileContent, additionalIniFileContent, abypassIsOnRoleFilePath) = 
                CreateABypassInitWithFullRoleAndConfiguration(defaultInitFile, envBaseDir, runPath, binDir, userIniSettingsFolder, language,
                environment, license, role, tsepIsolatedEnvDefinitions, sharingEnvTags, bypassIniFile);

            // Aggregate throws on an empty sequence, but the builder always adds several lines, so
            // the list is never empty. Lines are joined with CRLF.
            File.WriteAllText(iniFileToWrite, initFileContent.Aggregate((a, b) => a + "\r\n" + b));
            if (!string.IsNullOrEmpty(bypassIniFile))
            {
                // The additional content may hold only the environment and role lines, and can be
                // empty if the environment line is missing. Aggregate would then throw.
                File.WriteAllText(bypassIniFile, additionalIniFileContent.Aggregate((a, b) => a + "\r\n" + b));
            }
            // Only runs when a role ini was written, a bypass ini is given and the environment is
            // not legacy. It reads bypassIniFile, so that file must already have been written above.
            if (!string.IsNullOrEmpty(abypassIsOnRoleFilePath) && !isALegacyEnv && !string.IsNullOrEmpty(bypassIniFile)) 
                AddToDefinitionsToBypassIni(iniFileToWrite, bypassIniFile);
        }

        /// <summary>
        /// Writes a minimal ini that only repoints XSDATADIR to envBaseDir and drops XS_DIR. Every
        /// other line is kept as it was.
        /// </summary>
        public static void PatchTsIniFileOnlyXsDataDir(string envBaseDir, string iniFile, ITeklaSettings settings)
        {
            if(settings == null)
                throw new ArgumentNullException(nameof(settings));
            
            var initFileContent = CreateAIniFileWithOnlyEnvDefined(settings.GetDefaultInitFile(), envBaseDir);

            File.WriteAllText(iniFile, initFileContent);
        }

        /// <summary>
        /// Returns the default ini lines, the bypass ini lines and the role ini path. The role ini
        /// path is an empty string when no role ini is created. The role ini file itself is created
        /// on disk as a side effect.
        /// </summary>
        public static Tuple<List<string>,List<string>, string> CreateABypassInitWithFullRoleAndConfiguration(string defaultInitFile,
            string envBaseDir, string runPath, string binDir, string userIniSettingsFolder, TeklaLanguage language,
            TeklaDeployedEnvironment environment, TeklaLicense license, Tekla.Environment.Api.Client.TeklaRole role, 
            Dictionary<string, string> tsepIsolatedEnvDefinitions = null, bool trackEnvDataTags = false, string bypassIniFile = "")
        {
            // defaultInitFile and runPath are not checked here. A null value for them fails later
            // inside the file APIs.
            if (envBaseDir == null)
                throw new ArgumentNullException(nameof(envBaseDir));
            if (environment == null)
                throw new ArgumentNullException(nameof(environment));
            if (license == null)
                throw new ArgumentNullException(nameof(license));
            if (language == null)
                throw new ArgumentNullException(nameof(language));

            // load pastiniFile content to list skipping known existing defintions
            var defaultInitFileContent = File.ReadAllLines(defaultInitFile);
            // append content based on selected environment
            var initFileContent = new List<string>();
            var additionalIniFileContent = new List<string>();
            var haveLicenseTypeServer = false;
            foreach (var fileContent in defaultInitFileContent)
            {
                // This matches by substring, so any line that contains "set XS_DIR=" is dropped,
                // including commented ones.
                if (!fileContent.Contains("set XS_DIR="))//we will skipp XS_DIR always because not needed and can be the cause of strange behaviours
                {
                    if (fileContent.Contains("set XSDATADIR="))
                    {
                        // Trailing backslashes are trimmed and a single one is appended, so
                        // "C:\data\\" becomes "C:\data\".
                        initFileContent.Add("set XSDATADIR=" + envBaseDir.TrimEnd(new[] {'\\'}) + "\\");
                    }
                    else if (fileContent.Contains("set XSBIN="))
                    {
                        // GetFullPath resolves binDir against the process working directory. A
                        // relative binDir therefore depends on where the launcher was started.
                        initFileContent.Add("set XSBIN=" + Path.GetFullPath(binDir) + "\\"); // binDir is the relative portion only, the below TS.exe (in launcher dir), so we need to combine the full path
                    }
                    else
                    {
                        // avoid license server host definition to be replaced when online, or clear it since we are going to define it
                        if (fileContent.Contains("set XS_LICENSE_SERVER_HOST="))
                        {
                            // If the default ini already names a license server, the OnPrem branch
                            // below is skipped so that existing host stays in place.
                            haveLicenseTypeServer = true; 
                        }
                        initFileContent.Add(fileContent); // store the original unmodified
                    }
                }
            }

            // Later steps read role files from DeploymentPath. Legacy environments are expected to
            // have their own folder already.
            if (environment.Type != VersionedBlobType.LegacyEnvironment)
                Directory.CreateDirectory(environment.DeploymentPath);

            // When this variable is "true", fixed license settings are used no matter which
            // license was selected.
            if (Environment.GetEnvironmentVariable("XAT_FARMI_RUNNING") == "true")
            {
                initFileContent.Add("set XS_LICENSE_SERVER_SELECTION=1");
                initFileContent.Add("set XS_DEFAULT_LICENSE=Full");
                initFileContent.Add("set XS_LICENSE_SERVER_HOST=27001@license-server.example");
            }
            else if (license.LicenseType == "OnPrem" && !haveLicenseTypeServer)
            {
                initFileContent.Add("set XS_LICENSE_SERVER_SELECTION=1");
                initFileContent.Add("set XS_DEFAULT_LICENSE=" + license.LicenseName);
                var userIniFile = Path.Combine(userIniSettingsFolder, "user.ini");
                if (File.Exists(userIniFile))
                {
                    var userIniParser = new IniFileParserHelper(new FileReader(userIniFile));
                    var licenceFile = userIniParser.ReadProperty("XS_LICENSE_SERVER_HOST");
                    if (!string.IsNullOrEmpty(licenceFile))
                        initFileContent.Add("set XS_LICENSE_SERVER_HOST=" + licenceFile);
                    else
                        throw new IniOptionsException($"XS_LICENSE_SERVER_HOST not found in {userIniFile} or your are offline and we can't get any available online licenses");
                }
                else
                {
                    throw new IniOptionsException($"{userIniFile} needs to be created and XS_LICENSE_SERVER_HOST provided to use this mode or your are offline and we can't get any online licenses");
                }
            }
            else
            {
                // Online path: selection 2 together with the organization and license ids from the
                // selected license.
                initFileContent.Add("set XS_DEFAULT_LICENSE_ORGANIZATION_ID=" + license.OrganizationId);
                initFileContent.Add("set XS_DEFAULT_LICENSE_ORGANIZATION_NAME=" + license.OrganizationName);
                initFileContent.Add("set XS_DEFAULT_LICENSE_ID=" + license.LicenseId);
                initFileContent.Add("set XS_DEFAULT_LICENSE=" + license.DisplayName);
                initFileContent.Add("set XS_LICENSE_SERVER_SELECTION=2");
            }

            //ensure the TEMPLATE UI language is set
            initFileContent.Add("set XS_LANGUAGE=" + language.Name);

            // Force tracking of all join with current environment adding the right settings in ini
            if (environment.Type != VersionedBlobType.LegacyEnvironment && trackEnvDataTags)
                initFileContent.Add("set XS_SHARING_WRITE_ENV_DATA_TAGS=true");

            if (Environment.GetEnvironmentVariable("XAT_FARMI_RUNNING") == "true")
                initFileContent.Add("set XAT_FARMI_RUNNING=true");

            // When a bypass file is used, the environment and role lines go there instead of the
            // main ini.
            if (!string.IsNullOrEmpty(bypassIniFile)) 
                // init with full environment to be on user.ini and a bypass ini with full paths defined
                additionalIniFileContent.Add("set XS_DEFAULT_ENVIRONMENT=" + environment.EnvIniFilePath);
            else
                initFileContent.Add("set XS_DEFAULT_ENVIRONMENT=" + environment.EnvIniFilePath);

            // Builds a random 5-digit suffix, giving a name such as role-48213.ini in runPath. Two
            // runs can still pick the same number, and then they share a file.
            var runRoleIniIndex = new Random((int)DateTime.Now.Ticks).Next(10000, 99999);
            var runRoleIni = Path.Combine(runPath, $"role-{runRoleIniIndex}.ini");
            // A role ini is written when there is a role or at least one tsep definition. If there
            // is no role, the file starts out empty.
            if (role != null || (tsepIsolatedEnvDefinitions != null && tsepIsolatedEnvDefinitions.Any()))
            {
                // A null RoleFile becomes "", so the path points at DeploymentPath itself and
                // reading it throws.
                var roleContent = role == null ? String.Empty : File.ReadAllText(Path.Combine(environment.DeploymentPath, role.RoleFile ?? ""), System.Text.Encoding.Default);
                File.WriteAllText(runRoleIni, roleContent, System.Text.Encoding.Default);
                // The lines from launcher.before-role.ini are placed at the top of the role ini.
                // This runs before the tsep lines are appended, so those lines come after the
                // inserted block.
                AddLauncherBeforeRoleIniDefinitions(runRoleIni, userIniSettingsFolder);
                if (!string.IsNullOrEmpty(bypassIniFile))
                    additionalIniFileContent.Add("set XS_DEFAULT_ROLE=" + runRoleIni);
                else
                    initFileContent.Add("set XS_DEFAULT_ROLE=" + runRoleIni);

                // append any custom definition from tsep parameters request
                if (tsepIsolatedEnvDefinitions != null)
                {
                    // The parser runs over the main ini as built so far. Its values are the
                    // existing option paths that the tsep folders are matched against.
                    var modifiedContent = new IniFileParserHelper(new FileReader(initFileContent.ToArray()));
                    // Opens the file in append mode, so the role content written above is kept.
                    // Encoding.Default is used to match the write before it.
                    using (System.IO.StreamWriter file = new System.IO.StreamWriter(runRoleIni, true, System.Text.Encoding.Default))
                    {
                        file.WriteLine();
                        foreach (var item in tsepIsolatedEnvDefinitions)
                        {
                            // This key holds folders separated by semicolons. Each folder is
                            // matched against the existing paths of every listed option rather
                            // than appended as is.
                            if (item.Key.Equals("TO_BE_PROCESSED_ENV_TARGET")) //we add subFolder on role and check if ADV_OPTION already exist to ensure highest priority
                            {
                                var valuesToWrite = new List<string>();
                                var folders = item.Value.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (var folder in folders)
                                {
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_SYSTEM", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_INP", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_APPLICATIONS_PATH", envBaseDir);

                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_MACRO_DIRECTORY", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_EXTENSION_DIRECTORY", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "DXK_SYMBOLPATH", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "DAK_BMPPATH", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_CLONING_TEMPLATE_DIRECTORY", envBaseDir);

                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_DRIVER", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_MODEL_TEMPLATE_DIRECTORY", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_PROFDB", envBaseDir);

                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_TEMPLATE_DIRECTORY_SYSTEM", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_TEMPLATE_DIRECTORY", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_TPLED_INI", envBaseDir);

                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_EXTERNAL_EXCEL_DESIGN_PATH", envBaseDir);
                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_UEL_IMPORT_FOLDER", envBaseDir);

                                    ProcessAdvancedOptionForSubPaths(modifiedContent, valuesToWrite, folder, "XS_DEFAULT_BREP_PATH", envBaseDir);
                                    //do not process profile catalogs, setcreators, diameter table and json conversion json path and catalog into this flow since they are dependent 
                                    //on profile pre deloyment that modifies the paths if "Advance_option_for_alt_path(each import type)" are mapped
                                }
                                // valuesToWrite already skips exact duplicate lines, so each line
                                // is written once.
                                foreach (var valueToWrite in valuesToWrite) //no need to check exit here because ini processing already merged the same paths completing order with the target priorities
                                {
                                    file.WriteLine(valueToWrite);
                                }
                            }
                            else
                            {
                                // Every other key has each existing folder appended to that
                                // variable. Folders that do not exist are silently skipped.
                                var fullPaths = item.Value.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                                foreach (var fullPath in fullPaths)
                                {
                                    if (Directory.Exists(fullPath))
                                    {
                                        //(on windows platform each line needs to end with \r\n)
                                        file.WriteLine("set " + item.Key + "=%" + item.Key + "%;" + fullPath);
                                    }
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // An empty path makes the caller skip the bypass merge step.
                runRoleIni = string.Empty;
            }

            initFileContent.Add("set XS_LAUNCHER=TRUE");
            if (role != null)
            {
                // With RoleFile "roles\\steel.ini" this gives "steel". A null RoleFile gives null,
                // which is appended as an empty value.
                initFileContent.Add("set XS_LAUNCHER_ROLE_FILENAME=" + Path.GetFileNameWithoutExtension(role.RoleFile));
            }
            
            return new Tuple<List<string>, List<string>, string>(initFileContent, additionalIniFileContent, runRoleIni);
        }

        /// <summary>
        /// Test if there is a folder in modified ini between the one the original repository that is a subset of unknown env path. 
        /// If so, then map to that folder. Since other depending advace options depend on this path they will get the correct directories.  
        /// </summary>
        /// <param name="iniParser">prior paths definition</param>
        /// <param name="defaultIniFileContent">the new ini being written and that we want to check if need to add or not</param>
        /// <param name="tsepUnknownPathToMerge">XS_PROJECT, XS_FIRM or XS_SYSTEM language dependent variable</param>
        /// <param name="advancedOption">advance option to ignore to avoid duplication</param>
        /// <param name="baseXsDataDir">current xsdatadir to trimm until</param>
        internal static void ProcessAdvancedOptionForSubPaths(IIniFileParserHelper iniParser, List<string> defaultIniFileContent, string tsepUnknownPathToMerge,
            string advancedOption, string baseXsDataDir)
        {
            // If the option is not defined, this depends on ReadProperty returning a non-null
            // string; a null result makes Split throw.
            var searchStringFolder = IsPathAChildOfTheDefinedOptionsPaths(iniParser.ReadProperty(advancedOption).Split(new[] {';'}), tsepUnknownPathToMerge, baseXsDataDir);
            if (!string.IsNullOrEmpty(searchStringFolder) && Directory.Exists(searchStringFolder))
            {
                //(on windows platform each line needs to end with \r\n)
                var lineToAdd = "set " + advancedOption + "=%" + advancedOption + "%;" + searchStringFolder;
                // An exact string match stops the same folder from being added twice for one
                // option.
                if(!defaultIniFileContent.Any(x => x.Equals(lineToAdd)))
                    defaultIniFileContent.Add(lineToAdd);
            }
        }

        /// <summary>
        /// Despite its name, this returns a path and not a bool. For the first option path that,
        /// relative to the data dir, appears inside pathToMap, it returns the part of pathToMap up
        /// to and including it. Example: base "C:\d", option "C:\d\env\system", pathToMap
        /// "X:\c\env\system\sub" returns "X:\c\env\system". It returns empty when nothing matches.
        /// </summary>
        private static string IsPathAChildOfTheDefinedOptionsPaths(string[] allPathsToConsider, string pathToMap, string baseXsDataDir)
        {
            foreach (var considerItem in allPathsToConsider)
            {
                // Replace is case sensitive, while the IndexOf check below ignores case.
                var replacedString = considerItem.Replace(baseXsDataDir, String.Empty).Trim(new[]{'\\'}).Trim(new[]{'/'});
                // Empty and "." are rejected, because they would match any path.
                if (!string.IsNullOrEmpty(replacedString) && !replacedString.Equals(".") && pathToMap.IndexOf(replacedString, StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    // return the subpath that is common to known paths in ini
                    var fIndex = pathToMap.IndexOf(replacedString, StringComparison.InvariantCultureIgnoreCase);
                    return pathToMap.Substring(0, fIndex) + replacedString;
                }
            }
            return String.Empty;
        }

        internal static string CreateAIniFileWithOnlyEnvDefined(string defaultInitFile, string envBaseDir)
        {
            // load pastiniFile content to list skipping known existing defintions
            var defaultInitFileContent = File.ReadAllLines(defaultInitFile);
            // append content based on selected environment
            var initFileContent = new List<string>();
            foreach (var fileContent in defaultInitFileContent)
            {
                // This match is looser than in the full builder: any line that mentions XS_DIR is
                // affected. envBaseDir is not normalised here.
                if (!fileContent.Contains("XS_DIR")) //we will skipp XS_DIR always because not needed and can be the cause of strange behaviours
                {
                    if (fileContent.Contains("set XSDATADIR="))
                    {
                        initFileContent.Add("set XSDATADIR=" + envBaseDir);
                    }
                    else
                    {
                        initFileContent.Add(fileContent); // store the original unmodified
                    }
                }
            }

            //(on windows platform each line needs to end with \r\n)
            var initFileContentStr = initFileContent.Aggregate((a, b) => a + "\r\n" + b);
            return initFileContentStr;
        }
        /// <summary>
        /// Merges the main ini with the bypass content, resolves XS_SYSTEM, XS_MACRO_DIRECTORY and
        /// XS_INP, and appends the folders that exist back onto the bypass file.
        /// </summary>
        internal static void AddToDefinitionsToBypassIni(string iniFileToWrite, string bypass)
        {
            // I can't live with this because I cannot access the user.ini paths and role.setting so I can't loop and delete the includes to avoid double definitions
            // so I need to copy to an other file the default env that has all the paths we need and wait for the result
            var tmpTweakedEnvIni = iniFileToWrite + ".bypass";
            // The temporary copy is needed so the parser sees both files together without changing
            // the main ini.
            File.WriteAllText(tmpTweakedEnvIni, File.ReadAllText(iniFileToWrite));
            // append all stuff from bypass file that is on role
            File.AppendAllText(tmpTweakedEnvIni, File.ReadAllText(bypass));

            // wait for ini to terminate processing to select the paths we need
            var ini = new IniFileParserHelper(new FileReader(tmpTweakedEnvIni));
            var systemPaths = ini.ReadProperty("XS_SYSTEM").Split(';').Where(x => Directory.Exists(x));
            var macroPaths = ini.ReadProperty("XS_MACRO_DIRECTORY").Split(';').Where(x => Directory.Exists(x));
            var inpPaths = ini.ReadProperty("XS_INP").Split(';').Where(x => Directory.Exists(x));

            var paths = new List<string>();
            // A blank separator line, so the appended set lines never join the last existing line
            // of the file.
            paths.Add("\r\n");
            if (systemPaths.Any())
                paths.Add("set XS_SYSTEM=%XS_SYSTEM%;" + string.Join(";", systemPaths));
            if (macroPaths.Any())
                paths.Add("set XS_MACRO_DIRECTORY=%XS_MACRO_DIRECTORY%;" + string.Join(";", macroPaths));
            if (inpPaths.Any())
                paths.Add("set XS_INP=%XS_INP%;" + string.Join(";", inpPaths));

            // copy to the role file because this is was always working on TS
            File.AppendAllLines(bypass, paths);
            // If any step above throws, the .bypass file is left on disk.
            File.Delete(tmpTweakedEnvIni);
        }
        /// <summary>
        /// The user's launcher.before-role.ini lines are placed first, so the role definitions that
        /// follow can override them.
        /// </summary>
        private static void AddLauncherBeforeRoleIniDefinitions(string runRoleIni, string userIniSettingsFolder)
        {
            var beforeRoleIni = Path.Combine(userIniSettingsFolder, "launcher.before-role.ini");
            if (File.Exists(beforeRoleIni))
            {
                var beforeRoleIniLines = File.ReadAllLines(beforeRoleIni);
                var userRoleFile = File.ReadAllLines(runRoleIni).ToList();
                userRoleFile.InsertRange(0, beforeRoleIniLines);
                File.WriteAllLines(runRoleIni, userRoleFile);
            }
        }

    }
}
