/*
 * Works out and manipulates folder paths for job settings and the file helpers. Default and
 * special folders come from the environment or from Reg32, and Keywords pairs each %KEYWORD% with
 * its folder, trailing separators removed. ReplaceDefaultSpecialFolders expands those keywords in
 * a stored path and InsertKeywordsForDefaultFolders turns a real path back into keyword form, so
 * both depend on the same list. DirSearch walks a folder tree lazily, filtering by type and by
 * name, path or text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Simple.FileFunctions
{
    /// <summary>
    /// Folder helpers: the application and temp folders, the JalnoNix default folders and the
    /// %KEYWORD% folder names that job settings store.
    /// </summary>
    public static class Folders
    {
        /// <summary>
        /// Documents and ProgramFiles come from the environment; every other member is looked up
        /// through Reg32 by its name, such as "Input", so renaming a member changes the key asked
        /// for.
        /// </summary>
        public enum DefaultFolders { Install, Config, Input, Output, Log, Backup, Temp, Documents, ProgramFiles }

        /// <summary>
        /// GetSpecialFolder maps CommonDocuments, and any value it does not list, through its
        /// default case.
        /// </summary>
        public enum SpecialFolders { AppData, CommonAppData, System, MyDocuments, MyPictures, MyDesktop, CommonDocuments }

        /// <summary>Joins a folder and a name; the name may start with a separator (\sub\file.txt).</summary>
        public static string Combine(string path1, string path2)
        {
            if (string.IsNullOrEmpty(path2)) return path1 ?? string.Empty;
            if (string.IsNullOrEmpty(path1)) return path2;
            // The separator is the one path1 already uses: Combine("C:\\a\\", "\\b.txt") gives
            // "C:\\a\\b.txt", while Combine("data", "x") falls back to the platform separator.
            char sep = path1.IndexOf('\\') >= 0 ? '\\' : path1.IndexOf('/') >= 0 ? '/' : Path.DirectorySeparatorChar;
            return path1.TrimEnd('\\', '/') + sep + path2.TrimStart('\\', '/');
        }

        /// <summary>The folder the application runs from.</summary>
        public static string App()
        {
            // BaseDirectory ends with a separator, which is trimmed so callers can append their
            // own.
            return AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/');
        }

        /// <summary>The vendor's folder under the user's temp folder (not created here).</summary>
        public static string TempFolderPath(string vendor)
        {
            return Path.Combine(Path.GetTempPath(), vendor ?? string.Empty).TrimEnd('\\', '/');
        }

        public static void CreateAnyFolder(string path)
        {
            // CreateDirectory also creates missing parent folders; an empty path is ignored.
            if (!string.IsNullOrEmpty(path) && !Directory.Exists(path)) Directory.CreateDirectory(path);
        }

        /// <summary>Copies a folder's files, with its subfolders when bSubFolders; existing files are replaced only when bOverWrite.</summary>
        public static void FolderCopy(string source, string dest, bool bSubFolders, bool bOverWrite)
        {
            CreateAnyFolder(dest);
            foreach (string file in Directory.GetFiles(source))
            {
                string target = Path.Combine(dest, Path.GetFileName(file));
                // The overwrite check is done here, so File.Copy may always overwrite; with
                // bOverWrite false an existing target is kept.
                if (bOverWrite || !File.Exists(target)) File.Copy(file, target, true);
            }
            // Deeper levels are always copied with subfolders, since they are reached only when
            // bSubFolders is set.
            if (bSubFolders)
                foreach (string dir in Directory.GetDirectories(source))
                    FolderCopy(dir, Path.Combine(dest, Path.GetFileName(dir)), true, bOverWrite);
        }

        public static bool IsFolder(string path)
        {
            return !string.IsNullOrEmpty(path) && Directory.Exists(path);
        }

        /// <summary>True when the folder's entries can be listed (a ready drive, a folder the user may read).</summary>
        public static bool IsFolderAccessible(string path)
        {
            try
            {
                // Listing the whole folder is the test; any exception, such as a drive that is not
                // ready or a denied folder, gives false.
                Directory.GetFileSystemEntries(path);
                return true;
            }
            catch { return false; }
        }

        public static bool IsSystemFolder(string path)
        {
            // Any error reading the attributes gives false.
            try { return (new DirectoryInfo(path).Attributes & FileAttributes.System) != 0; }
            catch { return false; }
        }

        /// <summary>
        /// Files under folder (and its subfolders) whose name, or full path when searchPath, holds
        /// searchTerm (a regular expression when regEx); with searchText the file's text is searched
        /// instead. fileTypes (null for all) limits the extensions. Unreadable folders are skipped.
        /// </summary>
        public static IEnumerable<string> DirSearch(string folder, bool subFolders, bool searchPath, bool regEx, bool searchText,
            string searchTerm, string[] fileTypes, bool ignoreCase)
        {
            string[] files, dirs;
            // A yield can't sit inside a try with a catch, so the folder is listed first; a folder
            // that can't be listed yields nothing and its subfolders are skipped.
            try
            {
                files = Directory.GetFiles(folder);
                dirs = subFolders ? Directory.GetDirectories(folder) : new string[0];
            }
            catch { yield break; }
            foreach (string file in files)
            {
                // Each fileTypes entry may itself be a list such as "jpg;png".
                if (fileTypes != null && !file.IsInType(fileTypes)) continue;
                string text = file;
                if (searchText)
                {
                    // The whole file is read as text; a file that can't be read is skipped.
                    try { text = File.ReadAllText(file); } catch { continue; }
                }
                else if (!searchPath) text = Files.GetFileName(file);
                if (IsMatch(text, searchTerm, regEx, ignoreCase)) yield return file;
            }
            // Files of a folder come before those of its subfolders, depth first, and nothing is
            // read until the caller enumerates.
            foreach (string dir in dirs)
                foreach (string file in DirSearch(dir, true, searchPath, regEx, searchText, searchTerm, fileTypes, ignoreCase))
                    yield return file;
        }

        static bool IsMatch(string text, string term, bool regEx, bool ignoreCase)
        {
            // An empty term matches every file, so DirSearch then filters by type only.
            if (string.IsNullOrEmpty(term)) return true;
            if (regEx) return Regex.IsMatch(text, term, ignoreCase ? RegexOptions.IgnoreCase : RegexOptions.None);
            return text.IndexOf(term, ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal) >= 0;
        }

        public static string GetDefaultFolder(DefaultFolders folder)
        {
            switch (folder)
            {
                case DefaultFolders.Documents:
                    return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                case DefaultFolders.ProgramFiles:
                    // PROGRAMFILES(X86) is set on 64-bit Windows, so the 32-bit program folder is
                    // preferred there.
                    return Environment.GetEnvironmentVariable("PROGRAMFILES(X86)") ?? Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles);
                default:
                    return Reg32.GetDefaultFolder(folder.ToString());
            }
        }

        public static string GetSpecialFolder(SpecialFolders folder)
        {
            switch (folder)
            {
                case SpecialFolders.AppData: return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                case SpecialFolders.CommonAppData: return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
                case SpecialFolders.System: return Environment.GetFolderPath(Environment.SpecialFolder.System);
                case SpecialFolders.MyDocuments: return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments);
                case SpecialFolders.MyPictures: return Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                case SpecialFolders.MyDesktop: return Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                default: return Environment.GetFolderPath(Environment.SpecialFolder.CommonDocuments);
            }
        }

        /// <summary>The folder keywords of job settings and the folders they stand for.</summary>
        static IEnumerable<KeyValuePair<string, string>> Keywords(string configFile)
        {
            // With no config file %CONFIGFILEFOLDER% stands for "". Each folder is looked up as
            // its pair is enumerated, so a full expansion asks for all of them.
            string configFolder = string.IsNullOrEmpty(configFile) ? string.Empty : Files.GetFileFolder(configFile);
            yield return Pair("%CONFIGFILEFOLDER%", configFolder);
            yield return Pair("%DEFAULTINPUT%", GetDefaultFolder(DefaultFolders.Input));
            yield return Pair("%DEFAULTOUTPUT%", GetDefaultFolder(DefaultFolders.Output));
            yield return Pair("%DEFAULTLOG%", GetDefaultFolder(DefaultFolders.Log));
            yield return Pair("%DEFAULTBACKUP%", GetDefaultFolder(DefaultFolders.Backup));
            yield return Pair("%DEFAULTTEMP%", GetDefaultFolder(DefaultFolders.Temp));
            yield return Pair("%DEFAULTCONFIG%", GetDefaultFolder(DefaultFolders.Config));
            yield return Pair("%MYDOCUMENTS%", GetSpecialFolder(SpecialFolders.MyDocuments));
            yield return Pair("%MYPICTURES%", GetSpecialFolder(SpecialFolders.MyPictures));
            yield return Pair("%MYDESKTOP%", GetSpecialFolder(SpecialFolders.MyDesktop));
            yield return Pair("%COMMONDOCUMENTS%", GetSpecialFolder(SpecialFolders.CommonDocuments));
            yield return Pair("%APPDATA%", GetSpecialFolder(SpecialFolders.AppData));
            yield return Pair("%COMMONAPPDATA%", GetSpecialFolder(SpecialFolders.CommonAppData));
        }

        static KeyValuePair<string, string> Pair(string keyword, string folder)
        {
            // Trimming the trailing separator lets "%DEFAULTINPUT%\a.tif" expand with exactly one
            // separator; a null folder becomes "".
            return new KeyValuePair<string, string>(keyword, (folder ?? string.Empty).TrimEnd('\\', '/'));
        }

        /// <summary>Replaces the folder keywords in path; %CONFIGFILEFOLDER% is the folder of configFile.</summary>
        public static string ReplaceDefaultSpecialFolders(string path, string configFile = "")
        {
            // A path without '%' can hold no keyword, so no folder lookups are made.
            if (string.IsNullOrEmpty(path) || path.IndexOf('%') < 0) return path;
            foreach (var k in Keywords(configFile))
                if (path.IndexOf(k.Key, StringComparison.OrdinalIgnoreCase) >= 0)
                    path = Regex.Replace(path, Regex.Escape(k.Key), k.Value.Replace("$", "$$"), RegexOptions.IgnoreCase);
            return path;
        }

        /// <summary>The reverse: the longest keyword folder that path starts with becomes its keyword.</summary>
        public static string InsertKeywordsForDefaultFolders(string path, string configFile = "")
        {
            if (string.IsNullOrEmpty(path)) return path;
            // The folder must end at a separator or at the path's end, so "C:\Scan\Out2" is not
            // taken for "C:\Scan\Out"; keywords whose folder is "" never match.
            var best = Keywords(configFile)
                .Where(k => k.Value.Length > 0 && path.StartsWith(k.Value, StringComparison.OrdinalIgnoreCase)
                    && (path.Length == k.Value.Length || path[k.Value.Length] == '\\' || path[k.Value.Length] == '/'))
                .OrderByDescending(k => k.Value.Length).FirstOrDefault();
            // With no match the default pair has a null Key and the path is returned as is. With
            // output "C:\Scan\Out", "c:\scan\out\a.pdf" becomes "%DEFAULTOUTPUT%\a.pdf", the rest
            // keeping its own case.
            return best.Key == null ? path : best.Key + path.Substring(best.Value.Length);
        }

        /// <summary>The folder tree's root names (My Documents, My Pictures, Desktop) as paths.</summary>
        public static string ReplaceMyFolders(string path)
        {
            // Only these exact, case-sensitive names are replaced; anything else is returned
            // unchanged.
            switch (path)
            {
                case "My Documents": return GetSpecialFolder(SpecialFolders.MyDocuments);
                case "My Pictures": return GetSpecialFolder(SpecialFolders.MyPictures);
                case "Desktop": return GetSpecialFolder(SpecialFolders.MyDesktop);
                default: return path;
            }
        }
    }
}
