using System.Collections.Generic;

namespace DotNetKit
{
    /// <summary>
    /// Installation and per-user settings for the application: versions, folders, configuration
    /// values and log cleanup.
    /// </summary>
    public interface ITeklaSettings
    {
        string GetBinDir();
        Dictionary<string, string> GetConfigurations();
        IEnumerable<TeklaLanguage> GetAvailableLanguages();
        string GetDefaultInitFile();
        TsBuildVersionType GetTsBuildType();
        string GetVersion();
        string GetReleaseVersionText();
        string GetModelDbVersion();
        string GetProductVersion();
        string GetMajorVersion();
        /// <summary>
        /// Read an advanced option set in the settings file
        /// </summary>
        /// <param name="propName">the propertyname</param>
        string ReadAdvancedOption(string propName);

        /// <summary>
        /// read a setting or advanced option, if not found or null return default
        /// </summary>
        /// <param name="key">Keyname</param>
        /// <param name="defaultValue">the defalt on null/not found</param>
        /// <returns>settings if found, otherwise defaultvalue</returns>
        string ReadSetting(string key, string defaultValue);

        /// <summary>
        /// write setting to configuration file
        /// </summary>
        /// <param name="keyData">key</param>
        /// <param name="value">value</param>
        /// <returns>returns the written value or String.Empty if error occurs</returns>
        string WriteStringSetting(string keyData, string value);

        /// <summary>
        /// The three user folders differ in scope. The per-version folder holds settings for this
        /// version only. The all-version folder is shared across versions.
        /// </summary>
        string GetUserDataFolder();
        string GetPerVersionUserSettingsFolder();
        string GetAllVersionSharedUserSettingsFolder();
        string GetProductName();
        /// <summary>
        /// Folders for environments and their download caches.
        /// </summary>
        string GetEnvsFolder();
        string GetEnvironmentCacheEnvDataFolder();
        string GetEnvironmentCacheExtDataFolder();
        string GetEnvironmentCacheModelTemplatesDataFolder();
        string GetEnvironmentCacheModelTrialsDataFolder();
        string GetTranslationsCacheFolder();
        /// <summary>
        /// if the cache is not working use this
        /// </summary>
        string GetDefaultDataDirFolder();
        /// <summary>
        /// Identifier of this installation.
        /// </summary>
        string GetInstallationId();
        
        /// <summary>
        /// Clean old log files in provided folder, all files matching filesToFind will be scanned
        /// and if entries are more then numberOfFilesToKeep the oldest files will be deleted
        /// </summary>
        void CleanOldLogEntriesByFileSearch(string filesToFind, int numberOfFilesToKeep);
        /// <summary>
        /// The same as the overload above, but it searches the given baseFolder.
        /// </summary>
        void CleanOldLogEntriesByFileSearch(string baseFolder, string filesToFind, int numberOfFilesToKeep);
        
        /// <summary>
        /// Get the full path to the Tekla logs folder
        /// </summary>
        string GetLogsFolder();
    }
}
