/*
 * Deploys environment packages into a local data folder. A shared common package and the selected
 * environment are deployed in parallel. For each one, HandleEnvAsync finds the version, downloads
 * the package through the package client, and unzips it only when the version.file marker in the
 * target folder holds a different version. After both succeed, InstallEnvironmentAsync records the
 * deployment folder and its single env_*.ini file and fills the roles from role_*.ini files. The
 * folder names come from TranslateEnvNameToEnvFolder, which must give the same result every time
 * for a given environment.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml;
using Microsoft.Extensions.Logging;
using PowerPlayZipper.Migration;
using Tekla.Environment.Api.Client;
using Tekla.Environment.Api.Client.Types;

namespace DotNetKit.Env
{
    public static class TeklaEnvDeploymentHelper
    {
        /// <summary>
        /// Returns an empty list when the config file does not exist.
        /// </summary>
        public static List<LocalPackage> GetPackages(string packagesFile)
        {
            var localPackages = new List<LocalPackage>();

            if (!File.Exists(packagesFile))
            {
                return localPackages;
            }

            var doc = new XmlDocument();
            doc.Load(packagesFile);
            // GetElementsByTagName finds package elements at any depth, in document order.
            // Duplicate ids are all kept, and HandleEnvAsync uses the first match.
            var packagesList = doc.GetElementsByTagName("package");

            foreach (XmlNode package in packagesList)
            {
                var id = package.Attributes["id"].Value;
                var version = package.Attributes["version"].Value;

                localPackages.Add(new LocalPackage(id, version));
            }

            return localPackages;
        }

        public static string TranslateEnvNameToEnvFolder(TeklaDeployedEnvironment env)
        {
            // Handle the classic environemnts
            if (env.Type == VersionedBlobType.ClassicEnvironment)
            {
                // A classic environment uses its drop-folder metadata entry if present, and
                // otherwise its Id, so its Name is never required.
                if (env.Metadata != null && env.Metadata.ContainsKey("TeklaLocalEnvironmentDropFolder"))
                {
                    return env.Metadata["TeklaLocalEnvironmentDropFolder"];
                }
                return env.Id;
            }

            if (string.IsNullOrWhiteSpace(env.Name))
            {
                throw new ArgumentException("Environment name cannot be null, empty, or whitespace.");
            }

            // The replacements are case-sensitive for "TSPackage" and "Environment", and
            // lower-case "environment" is removed as well. Example: "South Africa Environment"
            // becomes "South Africa ", then "south africa" after ToLower and Trim, and the mapping
            // below turns it into "southafrica".
            var name = env.Name.Replace("TSPackage", "")
                           .Replace("Environment", "")
                           .Replace("environment", "").ToLower().Trim();

            // These names need folder names that differ from the lowered name; for example "US
            // Environment" becomes "us", which maps to "USA".
            if (name.ToLower().Equals("us")) return "USA";
            if (name.ToLower().Equals("south africa")) return "southafrica";
            if (name.ToLower().Equals("south africa building point")) return "SouthAfricaBuildingPoint";
            if (name.ToLower().Equals("construsoft european")) return "construsofteuropean";
            if (name.ToLower().Equals("south east asia")) return "se_asia";
            if (name.ToLower().Equals("south america")) return "southamerica";
            if (name.ToLower().Equals("middle east")) return "middle_east";
            if (name.ToLower().Equals("blank project")) return "blankproject";

            // Any other name is used as its lowered, trimmed form; for example "Nordic
            // Environment" becomes "nordic".
            return name;
        }

        public static async Task<bool> InstallEnvironmentAsync(
            TeklaDeployedEnvironment teklaEnv, string versionToInstall,
            string envXsDataDir, string binDir,
            ILogger loggerPublisher,
            IPackageClient packageClient,
            string teklaTokenSessionId)
        {
            var taskList = new List<Task>();
            var packageConfig = Path.Combine(binDir, "Env", "packages.config");
            var ppZip = Path.Combine(binDir, "ppzip.exe");

            // The common package gets no version and is not required. Its version comes from
            // packages.config, and if that file has no matching entry, it counts as success
            // without a download.
            var t1 = Task.Run(async () => await HandleEnvAsync(new TeklaDeployedEnvironment("Common", "CommonEnvironment", "", VersionedBlobType.CommonFile),
                                                               Path.Combine(envXsDataDir, "common"), packageConfig, loggerPublisher,
                                                               packageClient, teklaTokenSessionId, "", false,
                                                               ppZip));

            var envDeploymentName = TranslateEnvNameToEnvFolder(teklaEnv);

            // The selected environment is required and uses the given version. If that version is
            // empty, it falls back to packages.config, where a missing entry is a failure.
            var t2 = Task.Run(async () => await HandleEnvAsync(teklaEnv, Path.Combine(envXsDataDir, envDeploymentName),
                                                               packageConfig, loggerPublisher,
                                                               packageClient, teklaTokenSessionId, versionToInstall,
                                                               isRequired: true, ppZip));

            taskList.Add(t1);
            taskList.Add(t2);

            // Both deployments run at the same time and must both finish before either result is
            // checked.
            await Task.WhenAll(taskList.ToArray());

            // Validate if Common and Environment are successfully loaded
            foreach (var t in taskList.ToArray())
            {
                // The cast works because Task.Run over an async lambda returning the tuple
                // produces a Task of that tuple. The first failed result is logged and makes the
                // whole install return false.
                var (result, resultMessage) = ((Task<(bool, string)>)t).Result;

                if (t.IsFaulted || !result)
                {
                    loggerPublisher.LogInformation("Failed... Task Result: " + resultMessage);
                    return false;
                }
            }

            // Single throws unless the deployment folder holds exactly one env_*.ini file.
            teklaEnv.DeploymentPath = Path.Combine(envXsDataDir, envDeploymentName);
            teklaEnv.EnvIniFilePath = Directory.GetFiles(teklaEnv.DeploymentPath, "env_*.ini").Single();

            ReadRoles(teklaEnv);
            return true;
        }

        public static void ReadRoles(TeklaDeployedEnvironment env)
        {
            var roles = new List<TeklaRole>();

            if (env == null)
            {
                throw new ArgumentNullException(nameof(env), "Environment object cannot be null.");
            }

            if (string.IsNullOrWhiteSpace(env.DeploymentPath))
            {
                throw new ArgumentException("Deployment path cannot be null, empty, or whitespace.", nameof(env.DeploymentPath));
            }

            // Each role_*.ini file becomes one role. Example: "role_Steel_Detailer.ini" becomes
            // "role Steel Detailer" after the underscores are replaced, then "Steel Detailer" once
            // "role" is removed and the result trimmed. RoleId keeps the full file name.
            string[] envRolesIniFiles = Directory.GetFiles(env.DeploymentPath, "role_*.ini");

            foreach (var envRoleFile in envRolesIniFiles)
            {
                roles.Add(new TeklaRole()
                {
                    RoleName = Path.GetFileNameWithoutExtension(envRoleFile).Replace("_", " ").Replace("role", "").Trim(),
                    RoleId = Path.GetFileName(envRoleFile),
                    RoleFile = envRoleFile
                });
            }
            // The role list is replaced, not merged, and it is empty when no role files exist.
            env.Roles = roles;
        }


        /// <summary>
        /// retrieves an Environment package and unzips it,
        /// if no version is given, the version is taken from the packages config
        /// </summary>
        public static async Task<(bool success, string message)> HandleEnvAsync(TeklaDeployedEnvironment teklaEnv, string envExecPath,
         string packageConfig, ILogger loggerPublisher, IPackageClient packageClient, string teklaSessionIdToken, string versionToInstall = "", bool isRequired = true, string ppZip = "")
        {
            loggerPublisher.LogInformation("Sync " + teklaEnv.Name + " Files...  Please Wait");

            var envName = teklaEnv.Name;
            var envId = teklaEnv.Id;
            var version = versionToInstall;

            // An explicit version is used directly. Otherwise the version is looked up in
            // packages.config by the environment Id.
            if (string.IsNullOrEmpty(versionToInstall))
            {
                var envPackageRelation = GetPackages(packageConfig);
                var packageInfo = envPackageRelation.FirstOrDefault(x => x.Id == envId);

                if (packageInfo == null)
                {
                    if (isRequired)
                    {
                        loggerPublisher.LogInformation("Failed... Cant Prepare " + envName + " Files... " + envId + " not found");
                        return (false, "Failed... Cant Prepare " + envName + " Files... " + envId + " not found");
                    }

                    // A package that is optional and not listed is skipped, and the result still
                    // reports success.
                    return (true, "Package " + envName + " not required to be downloaded...");
                }

                version = packageInfo.Version;
            }

            //Download package
            var envPackageFile = await packageClient.DownloadPackageAsync(teklaSessionIdToken, envId, version);


            // An empty path from the package client means the download failed.
            if (string.IsNullOrEmpty(envPackageFile))
            {
                loggerPublisher.LogInformation("Failed... Download " + envName + " Files Failed... Make sure network connection exists to binary repository");
                return (false, "Failed... Download " + envName + " Files Failed... Make sure network connection exists to binary repository");
            }

            //Check Environments file
            var fileVersionInd = Path.Combine(envExecPath, "version.file");

            // Unzipping happens only when the marker differs. For example, with "2.1" in
            // version.file and version "2.1" the existing files are kept, while a missing marker
            // reads as "".
            if (ReadVersion(fileVersionInd) != version)
            {
                loggerPublisher.LogInformation("Unzip " + envName + " Files to " + envExecPath);

                if (!await UnzipBlob(envPackageFile, envExecPath, teklaEnv.Type == VersionedBlobType.ClassicEnvironment, ppZip))
                {
                    loggerPublisher.LogInformation("Failed... Unzip " + envName + " to " + envExecPath + " => Maybe locked  Files");
                    return (false, "Failed... Unzip " + envName + " to " + envExecPath + " => Maybe locked  Files");
                }

                // The marker is written only after a successful unzip, so a failed unzip is tried
                // again on the next run.
                File.WriteAllText(fileVersionInd, version ?? "");
            }

            loggerPublisher.LogInformation("Sync " + envName + "...  Done...");
            return (true, "");

        }

        /// <summary>
        /// A missing marker gives an empty string, and Trim stops a trailing newline from causing a
        /// false mismatch.
        /// </summary>
        private static string ReadVersion(string fileToRead)
        {
            if (!File.Exists(fileToRead))
            {
                return string.Empty;
            }

            return File.ReadAllText(fileToRead).Trim();
        }

        private static async Task<bool> UnzipBlob(string zipPath, string dropFolder, bool isClassic, string ppZip = "")
        {
            // This check runs before Task.Run, so a missing zip throws to the caller instead of
            // returning false.
            if (!File.Exists(zipPath))
            {
                throw new FileNotFoundException($"{zipPath} not found");
            }


            return await Task.Run(() =>
            {
                try
                {
                    // A classic package is extracted straight into the cleared target folder.
                    if (isClassic)
                    {
                        CleanUpExistingFolders(dropFolder);
                        ExtractFolderToTempDropFolder(zipPath, ppZip, dropFolder);
                    }
                    else
                    {
                        // Other packages are extracted to a sibling "_unzip" folder, and only the
                        // chosen subfolder is moved into place.
                        var tempDropFolder = dropFolder + "_unzip";

                        CleanUpExistingFolders(dropFolder);
                        CleanUpExistingFolders(tempDropFolder);

                        ExtractFolderToTempDropFolder(zipPath, ppZip, tempDropFolder);

                        // Only one folder is moved into the target. The "tools" subfolder is
                        // preferred, then "build", and if neither exists the whole temporary
                        // folder is used.
                        var dropFolderInSubFolder = Path.Combine(tempDropFolder, "tools");
                        if (!Directory.Exists(dropFolderInSubFolder))
                        {
                            dropFolderInSubFolder = Path.Combine(tempDropFolder, "build");
                        }

                        if (!Directory.Exists(dropFolderInSubFolder))
                        {
                            dropFolderInSubFolder = tempDropFolder;
                        }

                        // The target was deleted above, so Move can create it. When the whole temp
                        // folder is moved, there is nothing left to delete.
                        Directory.Move(dropFolderInSubFolder, dropFolder);
                        if (Directory.Exists(tempDropFolder))
                        {
                            Directory.Delete(tempDropFolder, true);
                        }
                    }

                    return true;
                }
                catch (Exception)
                {
                    // Any failure during cleanup, extraction or the move gives false, which
                    // HandleEnvAsync reports as possibly locked files.
                    return false;
                }
            });

        }

        /// <summary>
        /// The delete is recursive and does nothing if the folder does not exist.
        /// </summary>
        private static void CleanUpExistingFolders(string folderToClean)
        {
            if (Directory.Exists(folderToClean))
            {
                Directory.Delete(folderToClean, true);
            }
        }

        private static void ExtractFolderToTempDropFolder(string zipPath,string ppZip, string tempDropFolder)
        {
            // The target folder is created first, so both extraction paths write into a folder
            // that exists.
            Directory.CreateDirectory(tempDropFolder);

            // An empty ppZip path means the in-process ZipFile extraction is used instead of the
            // external tool.
            if (string.IsNullOrEmpty(ppZip))
            {
                ZipFile.ExtractToDirectory(zipPath, tempDropFolder);
                return;
            }

            Process unzipper = new Process();

            // The zip path and output folder are quoted, so paths containing spaces reach the tool
            // as single arguments.
            unzipper.StartInfo = new ProcessStartInfo
            {
                FileName = ppZip,
                Arguments = $"-u \"{zipPath}\" -o \"{tempDropFolder}\"",
                UseShellExecute = false,
                RedirectStandardOutput = true,
                CreateNoWindow = true
            };

            // Output is read to the end so the tool never blocks, and a nonzero exit code throws.
            unzipper.Start();
            unzipper.StandardOutput.ReadToEnd();
            unzipper.WaitForExit();
            if (unzipper.ExitCode != 0)
            {
                throw new InvalidOperationException($"Unzip failed with exit code {unzipper.ExitCode}");
            }

        }
    }
}
