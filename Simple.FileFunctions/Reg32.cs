using System;
using Microsoft.Win32;

namespace Simple.FileFunctions
{
    /// <summary>
    /// Registry settings of the suite under HKLM\SOFTWARE\&lt;app&gt;\&lt;section&gt;, the default folders
    /// (HKLM\SOFTWARE\JalnoNix\DefaultFolders), Explorer folder menus and file associations.
    /// </summary>
    public static class Reg32
    {
        /// <summary>The OEM product name (HKLM\SOFTWARE\JalnoNix\Registration, OEMIndexName), else defaultName.</summary>
        public static string GetOEMName(string defaultName)
        {
            string name = GetLMSetting("JalnoNix", "Registration", "OEMIndexName", null);
            return string.IsNullOrEmpty(name) ? defaultName : name;
        }

        /// <summary>A default folder (Install, Config, Input, Output, Log, Backup, Temp), "" when not set.</summary>
        public static string GetDefaultFolder(string name)
        {
            return GetLMSetting("JalnoNix", "DefaultFolders", name, string.Empty);
        }

        public static void SetDefaultFolder(string name, string path)
        {
            SetLMSetting("JalnoNix", "DefaultFolders", name, path);
        }

        public static string GetLMSetting(string app, string section, string key, string defaultValue)
        {
            try
            {
                using (RegistryKey k = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + app + @"\" + section))
                {
                    object value = k == null ? null : k.GetValue(key);
                    return value == null ? defaultValue : value.ToString();
                }
            }
            catch { return defaultValue; }
        }

        public static void SetLMSetting(string app, string section, string key, string value)
        {
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\" + app + @"\" + section))
                k.SetValue(key, value ?? string.Empty);
        }

        /// <summary>An Explorer folder menu entry: HKCR\Directory\shell\&lt;key&gt; shows text and runs command.</summary>
        public static void AddFolderContextMenu(string text, string key, string command)
        {
            using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(@"Directory\shell\" + key))
            {
                k.SetValue("", text);
                using (RegistryKey c = k.CreateSubKey("command")) c.SetValue("", command);
            }
        }

        public static void DeleteFolderContextMenu(string key)
        {
            Registry.ClassesRoot.DeleteSubKeyTree(@"Directory\shell\" + key, false);
        }

        /// <summary>The command of a folder menu entry, "" when there is none.</summary>
        public static string FolderContextCommand(string key)
        {
            using (RegistryKey k = Registry.ClassesRoot.OpenSubKey(@"Directory\shell\" + key + @"\command"))
                return k == null ? string.Empty : (k.GetValue("") ?? string.Empty).ToString();
        }

        /// <summary>Opens files of ext with exe through progId; icon null takes the exe's first icon. False on failure.</summary>
        public static bool AssociateFileExt(string ext, string progId, string description, string icon, string exe)
        {
            try
            {
                using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(ext)) k.SetValue("", progId);
                using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(progId))
                {
                    k.SetValue("", description);
                    using (RegistryKey i = k.CreateSubKey("DefaultIcon")) i.SetValue("", icon ?? exe + ",0");
                    using (RegistryKey c = k.CreateSubKey(@"shell\open\command")) c.SetValue("", "\"" + exe + "\" \"%1\"");
                }
                return true;
            }
            catch { return false; }
        }
    }
}
