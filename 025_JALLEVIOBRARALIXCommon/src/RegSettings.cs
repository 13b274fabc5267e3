using System;
using Microsoft.Win32;
using System.Reflection;

namespace JALLEVIO.BRARALIX.Common
{
    /// <summary>
    /// Encapsulates settings stored in the registry.
    /// </summary>
    public class RegSettings
    {
        /// <summary>
        /// Created lazily, without a lock, so two threads can each create an instance on first use.
        /// </summary>
        static RegSettings app;
        /// <summary>
        /// Machine-wide settings for the application.
        /// </summary>
        public static RegSettings App
        {
            get
            {
                if (app == null)
                    app = new RegSettings(SettingType.Machine);

                return app;
            }
        }

        static RegSettings user;
        /// <summary>
        /// User settings for the application.
        /// </summary>
        public static RegSettings User
        {
            get
            {
                if (user == null)
                    user = new RegSettings(SettingType.User);

                return user;
            }
        }

        RegistryKey registry;

        public RegSettings(SettingType settingType, string subkey)
        {
            // Key path is SOFTWARE\<company>\<product>, plus the subkey when one is given. Company
            // and product come from AssemblySettings.
            string fullSubkey = string.Format(@"SOFTWARE\{0}\{1}{2}",
                AssemblySettings.AssemblyCompany,
                AssemblySettings.AssemblyProduct,
                (subkey != null) ? @"\" + subkey : "");
            // CreateSubKey opens the key or creates it, always writable. Under LocalMachine this
            // can fail without administrative rights.
            registry = (settingType == SettingType.Machine) ?
                Registry.LocalMachine.CreateSubKey(fullSubkey) :
                Registry.CurrentUser.CreateSubKey(fullSubkey);
        }

        public RegSettings(SettingType settingType)
            : this(settingType, null)
        { }

        /// <summary>
        /// Saves key value into registry.
        /// </summary>
        public void SaveSetting(string name, string value)
        {
            SaveSetting(null, name, value);
        }

        /// <summary>
        /// Saves key value into registry.
        /// </summary>
        public void SaveSetting(string subkey, string name, string value)
        {
            // Writes always as REG_SZ, so values come back as strings.
            RegistryKey keyPath = (subkey != null) ? registry.CreateSubKey(subkey) : registry;
            keyPath.SetValue(name, value, RegistryValueKind.String);
        }

        public void DeleteSetting(string subkey, string name)
        {
            // A missing value is ignored rather than throwing. Even so, the subkey is created if
            // absent.
            RegistryKey keyPath = (subkey != null) ? registry.CreateSubKey(subkey) : registry;
            keyPath.DeleteValue(name, false);
        }

        /// <summary>
        /// Returns value stored in the registry under the specified key.
        /// </summary>
        public object LoadSetting(string name, Object defValue)
        {
            return LoadSetting(null, name, defValue);
        }

        /// <summary>
        /// Returns value stored in the registry under the specified key.
        /// </summary>
        public object LoadSetting(string subkey, string name, Object defValue)
        {
            // Reading with a subkey creates that key if it does not exist.
            RegistryKey keyPath = (subkey != null) ? registry.CreateSubKey(subkey) : registry;
            return keyPath.GetValue(name, defValue);
        }

        public bool SettingExists(string subkey, string name, out object value)
        {
            RegistryKey keyPath = (subkey != null) ? registry.CreateSubKey(subkey) : registry;
            value = keyPath.GetValue(name, null);
            // A stored value can never be null, so null means the name is absent.
            return value != null;
        }
    }
}
