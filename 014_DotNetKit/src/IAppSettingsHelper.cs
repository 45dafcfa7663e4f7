using System.Collections.Generic;
namespace DotNetKit
{
    /// <summary>
    /// Key-value settings storage. A key can hold one value or several.
    /// </summary>
    public interface IAppSettingsHelper
    {
        /// <summary>
        /// True when the backing settings file exists on disk.
        /// </summary>
        bool Exists();

        /// <summary>
        /// Get the valueName content tha was previously set or default if not exits
        /// </summary>
        T GetValue<T>(string valueName, T defaultValue = default(T));
        /// <summary>
        /// Store the value in the settings
        /// </summary>
        bool SetValue<T>(string valueName, T value);
        /// <summary>
        /// Read a splitted value for that key
        /// </summary>
        IList<string> GetValueList(string valueName);
        /// <summary>
        /// Read a splitted value for that key
        /// </summary>
        SortedSet<string> GetValues(string valueName);
        /// <summary>
        /// Remove a value if that string exist for that value
        /// </summary>
        bool RemoveValue(string valueName, string value);
        /// <summary>
        /// Add a singular value to the already existing values in configuration file
        /// </summary>
        bool AddValue(string valueName, string value);
    }
}
