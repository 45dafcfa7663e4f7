/*
 * Stores application settings in one file whose path is fixed at construction, and forwards every
 * read and write to an AppUserSettingsFile built with the names SystemConfigurationSettings and
 * appSettings. Each constructor creates the file's folder before assigning the path, so the folder
 * is there before any write.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;


namespace DotNetKit.AppUserSettings
{
    public class SystemConfigurationSettingsHelper : IAppSettingsHelper
    {
        private readonly AppUserSettingsFile appUserSettingsFile;

        public SystemConfigurationSettingsHelper(ITeklaSettings commonInteropSettings, string settingsFileName)
        {
            if (commonInteropSettings == null)
                throw new ArgumentNullException("commonInteropSettings");

            // The file goes into the per-version user settings folder joined with
            // settingsFileName; CreateDirectory does nothing when the folder already exists.
            var executingPath = commonInteropSettings.GetPerVersionUserSettingsFolder();
            Directory.CreateDirectory(executingPath);
            appUserSettingsFile = new AppUserSettingsFile("SystemConfigurationSettings", "appSettings");
            appUserSettingsFile.SettingsFile = Path.Combine(executingPath, settingsFileName);
        }
        public SystemConfigurationSettingsHelper(string absolutePathNameForSettingsFile)
        {
            // An empty path is rejected with the same exception as null.
            if (string.IsNullOrEmpty(absolutePathNameForSettingsFile))
                throw new ArgumentNullException("absolutePathNameForSettingsFile");

            Directory.CreateDirectory(Directory.GetParent(absolutePathNameForSettingsFile).FullName);
            appUserSettingsFile = new AppUserSettingsFile("SystemConfigurationSettings", "appSettings");
            appUserSettingsFile.SettingsFile = absolutePathNameForSettingsFile;
        }

        public bool Exists()
        {
            return File.Exists(appUserSettingsFile.SettingsFile);
        }

        public T GetValue<T>(string valueName, T defaultValue = default(T))
        {
            return appUserSettingsFile.GetValue(valueName, defaultValue);
        }

        public bool SetValue<T>(string valueName, T value)
        {
            // A null value is refused before the file is touched, so nothing is cleared.
            if (value == null)
                return false;
            try
            {
                // Unlike AddValue, which adds to existing values, this path clears every entry
                // under the name first, so the new value replaces them.
                appUserSettingsFile.ClearValues(valueName);
                return appUserSettingsFile.SetValue(valueName, value);
            }
            catch (Exception e)
            {
                // Any failure from clearing or setting is logged through Trace and turned into
                // false, so no exception leaves this method.
                Trace.TraceError(string.Format("Failed to set value for {0} => {1} : {2}", valueName, value, e.Message));
                return false;
            }
        }

        public IList<string> GetValueList(string valueName)
        {
            return appUserSettingsFile.GetValueList(valueName);
        }

        public SortedSet<string> GetValues(string valueName)
        {
           return  appUserSettingsFile.GetValues(valueName);
        }

        public bool AddValue(string valueName, string value)
        {
            return appUserSettingsFile.AddValue(valueName, value); 
        }

        public bool RemoveValue(string valueName, string value)
        {
            return appUserSettingsFile.RemoveValue(valueName, value);
        }
    }


}
