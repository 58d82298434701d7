using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;

namespace Simple.FileFunctions
{
    /// <summary>
    /// File name, temp file, move and delete helpers shared by the imaging, export and wizard parts.
    /// </summary>
    public static class Files
    {
        static readonly char[] Separators = { '\\', '/' };

        /// <summary>
        /// A new, not yet existing file name in the temp folder of the vendor (created if missing).
        /// ext may be an extension ("pdf", ".pdf") or a file name whose extension is taken.
        /// </summary>
        public static string TempFileExt(this string ext, string vendor = "")
        {
            string folder = string.IsNullOrEmpty(vendor) ? Path.GetTempPath() : Folders.TempFolderPath(vendor);
            Folders.CreateAnyFolder(folder);
            string type = FileTypes.GetFileExtension(ext);
            if (type.Length == 0) type = "tmp";
            string file;
            do file = Path.Combine(folder, "tmp" + Guid.NewGuid().ToString("N").Substring(0, 12) + "." + type);
            while (File.Exists(file));
            return file;
        }

        /// <summary>
        /// A name that does not exist yet: the file itself when it is free and numberFirstFile is false,
        /// else name + separator + a zero-padded number (1, 2, ...) + extension.
        /// </summary>
        public static string UniqueFile(this string file, int numberLength = 4, string separator = "_", bool numberFirstFile = true)
        {
            if (!numberFirstFile && !File.Exists(file) && !Directory.Exists(file)) return file;
            string prefix = file.Substring(0, file.Length - GetFileName(file).Length);
            string name = Path.GetFileNameWithoutExtension(GetFileName(file));
            string ext = Path.GetExtension(GetFileName(file));
            for (int i = 1; ; i++)
            {
                string next = prefix + name + separator + i.ToString().PadLeft(numberLength, '0') + ext;
                if (!File.Exists(next) && !Directory.Exists(next)) return next;
            }
        }

        /// <summary>
        /// Moves path1 to path2 (copies it when bCopy). An existing path2 is replaced only when
        /// bOverWrite; bWaitForFile first waits for both files to be released.
        /// </summary>
        public static bool Move(string path1, string path2, bool bOverWrite = true, bool bWaitForFile = false, bool bCopy = false)
        {
            if (bWaitForFile)
            {
                WaitForFileInUse(path1, 2000, 100);
                WaitForFileInUse(path2, 2000, 100);
            }
            if (File.Exists(path2))
            {
                if (!bOverWrite) throw new IOException("File already exists: " + path2);
                if (string.Equals(Path.GetFullPath(path1), Path.GetFullPath(path2), StringComparison.OrdinalIgnoreCase)) return true;
                File.Delete(path2);
            }
            if (bCopy) File.Copy(path1, path2, bOverWrite);
            else File.Move(path1, path2);
            return true;
        }

        /// <summary>
        /// Deletes a file after waiting up to timeout ms for it to be released, to the recycle bin
        /// when bRecycle. Errors are thrown, unless bSilent, which returns false instead.
        /// </summary>
        public static bool Delete(string path, bool bSilent, bool bRecycle, int timeout)
        {
            try
            {
                if (!File.Exists(path)) return true;
                if (timeout > 0) WaitForFileInUse(path, timeout, Math.Max(10, timeout / 20));
                if (bRecycle)
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(path, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs,
                        Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin);
                else
                    File.Delete(path);
                return true;
            }
            catch
            {
                if (bSilent) return false;
                throw;
            }
        }

        /// <summary>
        /// Waits, checking every interval ms, until the file can be opened exclusively or timeout ms
        /// have passed. Returns true when the file is still in use.
        /// </summary>
        public static bool WaitForFileInUse(string path, int timeout = 1000, int interval = 100)
        {
            var clock = Stopwatch.StartNew();
            while (true)
            {
                if (!File.Exists(path)) return false;
                try
                {
                    using (new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) return false;
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { return false; }
                if (clock.ElapsedMilliseconds >= timeout) return true;
                Thread.Sleep(Math.Max(1, interval));
            }
        }

        public static long GetFileSize(string path)
        {
            return File.Exists(path) ? new FileInfo(path).Length : 0;
        }

        /// <summary>The name after the last \ or /.</summary>
        public static string GetFileName(string path)
        {
            if (string.IsNullOrEmpty(path)) return string.Empty;
            return path.Substring(path.LastIndexOfAny(Separators) + 1);
        }

        public static string GetFileNameNoExt(string path)
        {
            return Path.GetFileNameWithoutExtension(GetFileName(path));
        }

        /// <summary>The folder part, without the last separator ("" for a bare name).</summary>
        public static string GetFileFolder(string path)
        {
            if (string.IsNullOrEmpty(path)) return string.Empty;
            int i = path.LastIndexOfAny(Separators);
            if (i < 0) return string.Empty;
            // A drive root keeps its separator: C:\a.txt -> C:\
            if (i == 2 && path[1] == ':' || i == 0) return path.Substring(0, i + 1);
            return path.Substring(0, i);
        }

        /// <summary>True for C:\..., \\server\... and (here) /... paths.</summary>
        public static bool IsFullPath(string path)
        {
            if (string.IsNullOrEmpty(path)) return false;
            if (path.Length >= 3 && char.IsLetter(path[0]) && path[1] == ':' && (path[2] == '\\' || path[2] == '/')) return true;
            if (path.StartsWith(@"\\") || path.StartsWith("//")) return true;
            return Path.DirectorySeparatorChar == '/' && path[0] == '/';
        }

        /// <summary>Replaces the characters a file name may not hold; the folder part is kept.</summary>
        public static string ReplaceInvalidFileChars(string path, string replacement)
        {
            string name = GetFileName(path);
            string prefix = path.Substring(0, path.Length - name.Length);
            foreach (char c in Path.GetInvalidFileNameChars().Concat(":*?\"<>|"))
                name = name.Replace(c.ToString(), replacement);
            return prefix + name;
        }

        /// <summary>The first of the files that exists, else the last argument.</summary>
        public static string WhichFileExists(params string[] files)
        {
            foreach (string f in files)
                if (!string.IsNullOrEmpty(f) && File.Exists(f)) return f;
            return files.Length > 0 ? files[files.Length - 1] : string.Empty;
        }

        /// <summary>The file version of an exe or dll.</summary>
        public static string GetInfo(string file)
        {
            return FileVersionInfo.GetVersionInfo(file).FileVersion ?? string.Empty;
        }

        /// <summary>The job of a folder command such as "...\JalnoNix.exe" /c:"job.sic" /i:"%1".</summary>
        public static string GetJobPathFromCommandLine(string commandLine)
        {
            Match m = Regex.Match(commandLine ?? string.Empty, "/c:\"([^\"]*)\"", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value : string.Empty;
        }

        /// <summary>Opens the Explorer properties sheet of a file (Windows shell32).</summary>
        public static bool ShowFileProperties(string path)
        {
            var info = new SHELLEXECUTEINFO();
            info.cbSize = Marshal.SizeOf(info);
            info.lpVerb = "properties";
            info.lpFile = path;
            info.nShow = 5; // SW_SHOW
            info.fMask = 12; // SEE_MASK_INVOKEIDLIST
            return ShellExecuteEx(ref info);
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Auto)]
        struct SHELLEXECUTEINFO
        {
            public int cbSize;
            public uint fMask;
            public IntPtr hwnd;
            public string lpVerb, lpFile, lpParameters, lpDirectory;
            public int nShow;
            public IntPtr hInstApp, lpIDList;
            public string lpClass;
            public IntPtr hkeyClass;
            public uint dwHotKey;
            public IntPtr hIcon, hProcess;
        }

        [DllImport("shell32.dll", CharSet = CharSet.Auto)]
        static extern bool ShellExecuteEx(ref SHELLEXECUTEINFO lpExecInfo);
    }
}
