/*
 * Static helpers that wrap WPF, Win32 and library dialogs behind plain return values, where an
 * empty string means cancelled or failed. Input and file dialogs are shown modally, and their
 * answer is read only after a positive result. One BusyWindow is shared across calls:
 * ShowBusyWindow creates it on demand, SetBusyMessage updates it, and HideBusyWindow stops it and
 * clears the reference. The encryption helpers pass the same stored key to an external crypto
 * class. GetCurrentWindow looks up the active WPF window, falling back to the caller's or the
 * foreground window.
 */
using System;
using System.Linq;
using System.Windows;
using Media = System.Windows.Media;
using Simple.FileFunctions;
using System.IO;

namespace Simple.ControlLibrary
{
    public static class Dialogs
    {
        private static BusyWindow _busyWindow = null;
        private static string CryptKey = "CRYPT_KEY_PLACEHOLDER";

        /// <summary>
        /// Returns an empty string when ShowDialog gives false or null, so a cancelled prompt and
        /// an empty answer look the same to the caller.
        /// </summary>
        public static string GetInputBox(string Prompt, string Default, Window Owner = null)
        {
            string result = String.Empty;
            InputBox input = new InputBox(Prompt, Default, Owner);
            var dialogResult = input.ShowDialog();
            if (dialogResult == true)
            {
                result = input.DialogAnswer;
            }

            return result;
        }
        /// <summary>
        /// Follows the same pattern as GetInputBox: the entered text is returned only when the
        /// dialog result is true, otherwise an empty string.
        /// </summary>
        public static string GetPassword(string Prompt, string Default, Window Owner = null)
        {
            string result = String.Empty;
            PasswordInput input = new PasswordInput(Prompt, Default, Owner);
            var dialogResult = input.ShowDialog();
            if (dialogResult == true)
            {
                result = input.DialogAnswer;
            }
            return result;
        }
        public static void MsgBox(string Prompt, string Title = "", bool ShowError = false)
        {
            if (ShowError == true)
                MessageBox.Show(Prompt, Title, MessageBoxButton.OK, MessageBoxImage.Error);
            else
                MessageBox.Show(Prompt, Title);
        }
        public static bool MsgBoxYesNo(string Message, string Title = "Process Files")
        {
            // A null or empty message is replaced with a generic warning. Only an explicit No
            // returns false; every other result counts as yes.
            if (String.IsNullOrEmpty(Message)) Message = "This process cannot be undone. Continue?";
            var result = MessageBox.Show(Message, Title, MessageBoxButton.YesNo, MessageBoxImage.Question);
            if (result == MessageBoxResult.No) return false;
            return true;
        }
        /// <summary>
        /// Cancel, and any result other than Yes or No, maps to null, giving a three-way answer.
        /// </summary>
        public static bool? MsgBoxYesNoCancel(string Message, string Title)
        {
            var result = MessageBox.Show(Message, Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question);
            switch (result)
            {
                case MessageBoxResult.Yes:
                    return true;
                case MessageBoxResult.No:
                    return false;
                default:
                    return null;
            }
        }
        public static string SaveDialog(string DefaultFilePath, string Filter = "PDF files|*.pdf|TIFF files|*.tif|JPEG files|*.jpg", string DefaultExt = ".pdf")
        {
            try
            {
                var dlg = new Microsoft.Win32.SaveFileDialog();
                // Normalises the extension: an empty value becomes ".pdf", and "tif" becomes
                // ".tif"; values already starting with a dot pass through unchanged.
                if (string.IsNullOrEmpty(DefaultExt))
                {
                    dlg.DefaultExt = ".pdf";
                }
                else
                {
                    if (DefaultExt.StartsWith("."))
                    {
                        dlg.DefaultExt = DefaultExt;
                    }
                    else
                    {
                        dlg.DefaultExt = "." + DefaultExt;
                    }
                }

                // An empty filter falls back to a wider list than the parameter default, adding
                // PNG and GIF.
                if (string.IsNullOrEmpty(Filter))
                {
                    dlg.Filter = "PDF files|*.pdf|TIFF files|*.tif|JPEG files|*.jpg|PNG files|*.png|GIF files|*.gif";
                }
                else
                {
                    dlg.Filter = Filter;
                }

                // The file name is prefilled only for a full path, and the start folder is set
                // only if it exists, so a relative or stale default still opens the dialog.
                if (Files.IsFullPath(DefaultFilePath))
                {
                    dlg.FileName = Files.GetFileName(DefaultFilePath);
                }
                if (Directory.Exists(Files.GetFileFolder(DefaultFilePath)))
                {
                    dlg.InitialDirectory = Files.GetFileFolder(DefaultFilePath);
                }
                dlg.CheckFileExists = false;

                // ShowDialog returns bool?; cancelling gives false, which turns into an empty
                // string.
                if (!(dlg.ShowDialog().Value))
                {
                    return string.Empty;
                }
                else
                {
                    return dlg.FileName;
                }
            }
            catch
            {
                return string.Empty;
            }
        }
        /// <summary>
        /// Unlike SaveDialog, DefaultExt is used as given without adding a dot, and
        /// InitialDirectory is set without checking that the folder exists.
        /// </summary>
        public static string OpenDialog(string DefaultFolderPath, string Filter = "", string DefaultExt = "")
        {
            try
            {
                var dlg = new Microsoft.Win32.OpenFileDialog();
                if (string.IsNullOrEmpty(DefaultExt))
                {
                    dlg.DefaultExt = ".pdf";
                }
                else
                {
                    dlg.DefaultExt = DefaultExt;
                }

                if (string.IsNullOrEmpty(Filter))
                {
                    dlg.Filter = "Common Image Files|*.pdf;*.tif;*.tiff;*.jpg;*.jpeg;*.bmp;*.png;*.gif|PDF files|*.pdf|TIFF files|*.tif|JPEG files|*.jpg|PNG files|*.png|GIF files|*.gif|BMP files|*.bmp|All files|*.*";
                }
                else
                {
                    dlg.Filter = Filter;
                }

                if (Files.IsFullPath(DefaultFolderPath))
                {
                    dlg.FileName = Files.GetFileName(DefaultFolderPath);
                }
                dlg.InitialDirectory = Files.GetFileFolder(DefaultFolderPath);
                // With CheckFileExists off, the dialog accepts a name typed for a file that does
                // not exist, so callers must check before opening it.
                dlg.CheckFileExists = false;

                if (!(dlg.ShowDialog().Value))
                {
                    return string.Empty;
                }
                else
                {
                    return dlg.FileName;
                }
            }
            catch
            {
                return string.Empty;
            }
        }
        public static string BrowseFolder(string DefaultFolderPath, string Title = "Select a Folder")
        {
            var dialog = new Simple.ControlLibrary.FolderBrowser.WPFFolderBrowserDialog(Title);
            dialog.InitialDirectory = DefaultFolderPath;
            dialog.ShowDialog();
            var result = string.Empty;
            // Any exception while reading FileName is swallowed, leaving the empty string as the
            // result.
            try { result = dialog.FileName; } catch { }
            return result;
        }
        public static bool ReplaceFolderDialog()
        {
            var sb = new System.Text.StringBuilder();
            sb.AppendLine("Using relative paths lets you move files without updating individual");
            sb.AppendLine("job configurations using Global Settings Wizard.");
            sb.AppendLine(string.Empty);
            sb.AppendLine("Insert keywords for default folders?");
            return MsgBoxYesNo(sb.ToString(), "Replace Folder Constants");
        }
        public static void ErrorDialog(string AppName, string ErrorMessage)
        {
            var d = new ErrorDialog(AppName, ErrorMessage);
            d.ShowDialog();
        }

        #region Color pickers

        public static System.Drawing.Color DrawingColor(Media.Color MediaColor)
        {
            // Copies all four channels, alpha included: A=128, R=10, G=20, B=30 becomes the same
            // ARGB drawing colour.
            return System.Drawing.Color.FromArgb(MediaColor.A, MediaColor.R, MediaColor.G, MediaColor.B);
        }
        public static Media.Color PickColor(string Prompt, Media.Color DefaultColor)
        {
            return System.Windows.Media.Colors.Black;
        }

        #endregion

        #region Busy window
        /// <summary>
        /// An existing window is reused and shown again, and Message applies only when a new window
        /// is created; use SetBusyMessage to change the text of a window that already exists.
        /// </summary>
        public static void ShowBusyWindow(string Message = "")
        {
            if (_busyWindow == null)
                _busyWindow = new BusyWindow(Message);
            _busyWindow.Show();
        }
        /// <summary>
        /// Stops and closes the window, then drops the reference, so the next ShowBusyWindow
        /// builds a new window.
        /// </summary>
        public static void HideBusyWindow()
        {
            if (_busyWindow != null)
                _busyWindow.Stop();
            _busyWindow = null;
        }
        /// <summary>
        /// Valid only between ShowBusyWindow and HideBusyWindow; at other times _busyWindow is null
        /// and this line throws.
        /// </summary>
        public static void SetBusyMessage(string Message)
        {
            _busyWindow.BusyMessage = Message;
        }
        #endregion

        #region Cryptology functions

        public static string DecryptString(string CryptString)
        {
            var encrypt = new vbCrypt.EncryptionToolsClass();
            var key = CryptKey;
            // The parameter is passed by ref, but only this method's local copy can change; the
            // caller's string is unaffected. Both helpers use CryptKey, so they share one key.
            var decrypted = encrypt.Decrypt(key, ref CryptString);
            return decrypted;
        }
        public static string EncryptString(string TextString)
        {
            var encrypt = new vbCrypt.EncryptionToolsClass();
            var key = CryptKey;
            var encrypted = encrypt.Encrypt(key, ref TextString);
            return encrypted;
        }
        #endregion

        #region Window Services

        /// <summary>
        /// DebuggerHidden keeps the debugger from stepping into this method, so the exceptions it
        /// swallows do not interrupt stepping.
        /// </summary>
        [System.Diagnostics.DebuggerHidden]
        public static Window GetCurrentWindow(System.Windows.Controls.Button sender = null)
        {

            try
            {
                // When no window is active, SingleOrDefault returns null and the method returns at
                // once without trying the fallbacks. When more than one window is active, or
                // Application.Current is null, the exception is caught and the fallbacks below
                // run.
                return Application.Current.Windows.OfType<Window>().SingleOrDefault(x => x.IsActive);
            }
            catch { }
            try
            {
                // With a sender, the root visual of its presentation source is used; otherwise the
                // foreground handle is mapped through HwndSource, and a handle that is not a WPF
                // window yields null through the ?. operator.
                if (sender != null) return System.Windows.PresentationSource.FromVisual((System.Windows.Media.Visual)sender).RootVisual as Window;
                else return System.Windows.Interop.HwndSource.FromHwnd(ApplicationInfo.GetForegroundWindow())?.RootVisual as Window;
            }
            catch { }
            return null;
        }
        #endregion
    }
}
