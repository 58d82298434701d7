using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Microsoft.Win32;

namespace Simple.FileEditor.Client
{
    /// <summary>
    /// Registry entries that make a COM-registered UserControl an ActiveX control
    /// (HKEY_CLASSES_ROOT\CLSID\{guid}: Control, MiscStatus, TypeLib, Version).
    /// </summary>
    internal static class ComRegistration
    {
        // OLEMISC_RECOMPOSEONRESIZE | CANTLINKINSIDE | INSIDEOUT | ACTIVATEWHENVISIBLE | SETCLIENTSITEFIRST
        private const int OleMiscStatus = 131457;

        internal static void RegisterControl(Type t)
        {
            using (RegistryKey k = Registry.ClassesRoot.CreateSubKey(ClsidKey(t)))
            {
                k.CreateSubKey("Control").Close();
                using (RegistryKey misc = k.CreateSubKey("MiscStatus"))
                    misc.SetValue("", OleMiscStatus.ToString());
                using (RegistryKey lib = k.CreateSubKey("TypeLib"))
                    lib.SetValue("", Marshal.GetTypeLibGuidForAssembly(t.Assembly).ToString("B").ToUpper());
                Version v = t.Assembly.GetName().Version;
                using (RegistryKey ver = k.CreateSubKey("Version"))
                    ver.SetValue("", v.Major + "." + v.Minor);
            }
        }

        internal static void UnregisterControl(Type t)
        {
            using (RegistryKey k = Registry.ClassesRoot.OpenSubKey(ClsidKey(t), true))
            {
                if (k == null) return;
                foreach (string sub in new[] { "Control", "MiscStatus", "TypeLib", "Version" })
                    k.DeleteSubKeyTree(sub, false);
            }
        }

        private static string ClsidKey(Type t)
        {
            return @"CLSID\" + t.GUID.ToString("B").ToUpper();
        }
    }

    /// <summary>
    /// OLE colours and focus handling for a UserControl hosted as an ActiveX control.
    /// </summary>
    internal static class ActiveXControlHelpers
    {
        internal static int GetOleColorFromColor(Color c)
        {
            return ColorTranslator.ToOle(c);
        }

        internal static Color GetColorFromOleColor(int oleColor)
        {
            return ColorTranslator.FromOle(oleColor);
        }

        /// <summary>
        /// A COM host does not validate a .NET control when focus leaves it, so the control
        /// validates its children itself once focus is outside.
        /// </summary>
        internal static void HandleFocus(UserControl f)
        {
            if (!f.ContainsFocus)
                f.ValidateChildren();
        }

        /// <summary>
        /// Hands the loss of focus of a control and of all its children to the handler.
        /// </summary>
        internal static void WireUpHandlers(Control ctl, EventHandler validationHandler)
        {
            if (ctl == null) return;
            ctl.LostFocus += validationHandler;
            foreach (Control child in ctl.Controls)
                WireUpHandlers(child, validationHandler);
        }
    }
}
