/*
 * Wraps a few Windows facilities: the program's own path and the foreground window, appending text
 * files, looking up installed programs in the registry's Uninstall keys, the ODBC administrator
 * dialog, and Simple MAPI mail. GetForegroundWindow is shared, giving both the ODBC and the MAPI
 * dialogs their parent window. MailMessage collects a subject, body, attachments and recipients,
 * and its ShowDialog hands them to MAPIMail.EmailFies. EmailFies copies the recipient and file
 * descriptors into unmanaged arrays, calls MAPISendMail, and frees those arrays in a finally
 * block.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace Simple.FileFunctions
{
    public static class ApplicationInfo
    {
        /// <summary>The name of the assembly that asks (for its pack:// resource URIs).</summary>
        public static string AssemblyName
        {
            // GetCallingAssembly reports the assembly of the method that called this getter. If
            // the getter were inlined into that caller, it could report a different assembly.
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return Assembly.GetCallingAssembly().GetName().Name; }
        }

        /// <summary>The full path of the running program.</summary>
        public static string EXEPath
        {
            get
            {
                Assembly entry = Assembly.GetEntryAssembly();
                // GetEntryAssembly can return null, for example when managed code is hosted from
                // unmanaged code. In that case the path of the process's main module is used.
                return entry != null ? entry.Location : System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName;
            }
        }

        [DllImport("user32.dll")]
        public static extern IntPtr GetForegroundWindow();
    }

    public static class TextFiles
    {
        /// <summary>Appends the text of source to dest (created when missing).</summary>
        public static void AppendTextFiles(string dest, string source)
        {
            // The whole source is read into memory first, so a missing source throws before dest
            // is touched.
            File.AppendAllText(dest, File.ReadAllText(source));
        }
    }

    public static class InstalledProgram
    {
        const string Uninstall = @"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall";

        /// <summary>True when an installed program's DisplayName equals name (bExactMatch) or holds it.</summary>
        public static bool IsInstalled(string name, bool bExactMatch)
        {
            // Both the native registry view and the 32-bit (Wow6432Node) view are searched, so
            // 32-bit and 64-bit installs are both found.
            foreach (string root in new[] { Uninstall, @"SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall" })
                using (RegistryKey k = Registry.LocalMachine.OpenSubKey(root))
                {
                    if (k == null) continue;
                    foreach (string sub in k.GetSubKeyNames())
                        using (RegistryKey p = k.OpenSubKey(sub))
                        {
                            string display = p == null ? null : p.GetValue("DisplayName") as string;
                            if (display == null) continue;
                            // Both tests ignore case. With bExactMatch false and an empty name,
                            // IndexOf returns 0, so the first entry that has any DisplayName
                            // counts as a match.
                            if (bExactMatch ? string.Equals(display, name, StringComparison.OrdinalIgnoreCase)
                                            : display.IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0) return true;
                        }
                }
            return false;
        }
    }

    /// <summary>The Windows ODBC Data Source Administrator (odbccp32.dll).</summary>
    public static class ODBC
    {
        public static bool ShowDataSourceDialog()
        {
            return SQLManageDataSources(ApplicationInfo.GetForegroundWindow());
        }

        [DllImport("odbccp32.dll")]
        static extern bool SQLManageDataSources(IntPtr hwnd);
    }

    /// <summary>Mail through the Windows Simple MAPI client (mapi32.dll), which shows its send dialog.</summary>
    public static class MAPIMail
    {
        public static bool EmailFies(string[] files, string to, string subject, string body)
        {
            var recipients = new List<MapiRecipDesc>();
            if (!string.IsNullOrEmpty(to))
                recipients.Add(new MapiRecipDesc { recipClass = 1, name = to, address = "SMTP:" + to });
            var attachments = new List<MapiFileDesc>();
            foreach (string f in files ?? new string[0])
                attachments.Add(new MapiFileDesc { position = -1, path = f, name = Path.GetFileName(f) });
            var msg = new MapiMessage { subject = subject, noteText = body };
            try
            {
                // The counts are set by ToArray before anything can throw, so the finally block
                // always frees exactly as many structures as were written.
                msg.recips = ToArray(recipients, out msg.recipCount);
                msg.files = ToArray(attachments, out msg.fileCount);
                // MAPI_LOGON_UI | MAPI_DIALOG
                return MAPISendMail(IntPtr.Zero, ApplicationInfo.GetForegroundWindow(), msg, 0x1 | 0x8, 0) == 0;
            }
            finally
            {
                // Runs even when MAPISendMail throws, for example when mapi32.dll cannot be
                // loaded. Free skips a null pointer, which is what an empty list produces.
                Free<MapiRecipDesc>(msg.recips, msg.recipCount);
                Free<MapiFileDesc>(msg.files, msg.fileCount);
            }
        }

        /// <summary>
        /// Lays the items out back to back in one block. For example, with two items of size S, the
        /// second starts at p + S. StructureToPtr copies each string as a new ANSI string, and Free
        /// later releases those copies through DestroyStructure.
        /// </summary>
        static IntPtr ToArray<T>(List<T> items, out int count)
        {
            count = items.Count;
            if (count == 0) return IntPtr.Zero;
            int size = Marshal.SizeOf(typeof(T));
            IntPtr p = Marshal.AllocHGlobal(size * count);
            for (int i = 0; i < count; i++) Marshal.StructureToPtr(items[i], p + i * size, false);
            return p;
        }

        static void Free<T>(IntPtr p, int count)
        {
            if (p == IntPtr.Zero) return;
            int size = Marshal.SizeOf(typeof(T));
            for (int i = 0; i < count; i++) Marshal.DestroyStructure(p + i * size, typeof(T));
            Marshal.FreeHGlobal(p);
        }

        /// <summary>
        /// A class rather than a struct, so MAPISendMail receives a pointer to it. Field order must
        /// follow the native MapiMessage layout, because Sequential layout marshals the fields in
        /// declaration order.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        class MapiMessage
        {
            public int reserved;
            public string subject, noteText, messageType, dateReceived, conversationID;
            public int flags;
            public IntPtr originator;
            public int recipCount;
            public IntPtr recips;
            public int fileCount;
            public IntPtr files;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        struct MapiRecipDesc
        {
            public int reserved, recipClass;
            public string name, address;
            public int eIDSize;
            public IntPtr entryID;
        }

        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
        struct MapiFileDesc
        {
            public int reserved, flags, position;
            public string path, name;
            public IntPtr type;
        }

        [DllImport("mapi32.dll", CharSet = CharSet.Ansi)]
        static extern int MAPISendMail(IntPtr session, IntPtr hwnd, MapiMessage message, int flags, int reserved);
    }
}

namespace Simple.FileFunctions
{
    public class MailAttachment
    {
        public MailAttachment(string filePath) { FilePath = filePath; }
        public string FilePath { get; private set; }
    }

    /// <summary>A message shown in the MAPI client's send dialog.</summary>
    public class MailMessage
    {
        private readonly string _subject, _body;
        private readonly List<MailAttachment> _attachments;
        private readonly List<string> _to;

        public MailMessage(string subject, string body, List<MailAttachment> attachments, List<string> to)
        {
            _subject = subject;
            _body = body;
            // Null lists become empty ones, so ShowDialog can join and convert them without a null
            // check.
            _attachments = attachments ?? new List<MailAttachment>();
            _to = to ?? new List<string>();
        }

        public bool ShowDialog()
        {
            // A result of 0 from MAPISendMail is the only outcome that yields true, so a cancelled
            // dialog also returns false.
            return MAPIMail.EmailFies(_attachments.ConvertAll(a => a.FilePath).ToArray(), string.Join(";", _to), _subject, _body);
        }
    }
}
