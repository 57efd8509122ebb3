/*
 * Keeps the application's settings as string values under HKEY_CURRENT_USER\Software\DP5, one
 * value per AppRegValueName member. Reading throws when the key or the value is missing. Writing
 * creates the key when it is absent and hands failures back as a message string, so callers must
 * catch exceptions on reads and test the returned text on writes.
 */
using System;
using System.Globalization;
using Microsoft.Win32;

namespace DP5Engine
{
    /// <summary>
    /// The values that AppConfig keeps in the application's registry key.
    /// </summary>
    internal enum AppRegValueName
    {
        ACTIVATION_KEY,
        DESTINATION_DIRECTORY,
        SERIAL_NUMBER,
        USER_NAME
    }

    /// <summary>
    /// Reads and writes the application's registry values under HKEY_CURRENT_USER.
    /// </summary>
    internal static class UnsafeMethodsApp
    {
        /// <summary>
        /// This path is relative to HKEY_CURRENT_USER. Both methods open or create this same
        /// subkey, so changing it moves every setting at once.
        /// </summary>
        internal const string AppRegKeyPath = @"Software\DP5";

        internal static string readStringValueFromAppRegSettings(AppRegValueName valueName)
        {
            using (RegistryKey key = Registry.CurrentUser.OpenSubKey(AppRegKeyPath))
            {
                if (key == null)
                {
                    throw new AppConfigRegKeyException(string.Format(CultureInfo.InvariantCulture, @"Registry key HKEY_CURRENT_USER\{0} not found", AppRegKeyPath));
                }
                // The value name is the enum member's own text, so AppRegValueName.USER_NAME reads
                // the value called USER_NAME. Renaming a member changes which value is looked up.
                object value = key.GetValue(valueName.ToString());
                if (value == null)
                {
                    throw new AppConfigRegValueException(string.Format(CultureInfo.InvariantCulture, @"Registry value {0} not found in HKEY_CURRENT_USER\{1}", valueName, AppRegKeyPath));
                }
                // Values stored as other kinds still come back as text; for example, a DWORD
                // holding 42 returns "42".
                return value.ToString();
            }
        }

        /// <summary>
        /// Returns null on success and a message on failure, so callers test the result for null
        /// instead of catching.
        /// </summary>
        internal static string setStringValueInAppRegSettings(AppRegValueName valueName, string value)
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.CreateSubKey(AppRegKeyPath))
                {
                    // A null value is written as an empty string, and the kind is always REG_SZ,
                    // whatever kind the value had before.
                    key.SetValue(valueName.ToString(), value ?? string.Empty, RegistryValueKind.String);
                }
                return null;
            }
            catch (Exception ex) when (ex is UnauthorizedAccessException || ex is System.Security.SecurityException || ex is System.IO.IOException)
            {
                // Only access, security and I/O failures become messages. Any other exception
                // still reaches the caller.
                return string.Format(CultureInfo.InvariantCulture, "Unable to set registry value {0}: {1}", valueName, ex.Message);
            }
        }
    }
}
