/*
 * Shows a model's file list and acts on it: picking an entry makes it the displayed file, and
 * context actions open, reveal, browse or delete the selected entry. SetDataObject must be called
 * first, since every handler uses the stored model, and it registers this control on the model.
 * Entries may be full paths or names relative to the model's DisplayFolder, and each action
 * resolves them accordingly.
 */
using Simple.FileFunctions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace Simple.ImageControls
{
    public partial class FileList : UserControl
    {
        /// <summary>
        /// The model set by SetDataObject; null until then.
        /// </summary>
        FileModel.BrowserData bd = null;
        public FileList()
        {
            InitializeComponent();

        }

        public void SetDataObject(FileModel.BrowserData fm)
        {
            this.bd = fm;
            this.DataContext = bd;
            // Gives the model a reference back to this control.
            bd.ataFiles = this;
        }

        private void listFiles_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The file picked in the list (or by NextFile/LastFile) is shown.
            if (listFiles.SelectedItem != null)
                bd.DisplayFile = listFiles.SelectedItem.ToString();
        }

        /// <summary>
        /// Moving the index raises SelectionChanged, which shows the new file; at either end of the
        /// list nothing changes.
        /// </summary>
        public void NextFile()
        {
            if (listFiles.SelectedIndex < listFiles.Items.Count - 1)
                listFiles.SelectedIndex++;
        }

        public void LastFile()
        {
            if (listFiles.SelectedIndex > 0)
                listFiles.SelectedIndex--;
        }


        /// <summary>
        /// Relative names are joined to DisplayFolder with a backslash before opening.
        /// </summary>
        private void Open_Click(object sender, RoutedEventArgs e)
        {
            if (Files.IsFullPath(listFiles.SelectedItem.ToString()))
                bd.OpenImageInDefaultApp(listFiles.SelectedItem.ToString());
            else
                bd.OpenImageInDefaultApp(bd.DisplayFolder + @"\" + listFiles.SelectedItem.ToString());
        }

        private void ExploreFolder_Click(object sender, RoutedEventArgs e)
        {
            if (Files.IsFullPath(listFiles.SelectedItem.ToString()))
            {
                System.Diagnostics.Process.Start(Files.GetFileFolder(listFiles.SelectedItem.ToString()));
            }
            else
            {
                System.Diagnostics.Process.Start(Files.GetFileFolder(bd.DisplayFolder + @"\" + listFiles.SelectedItem.ToString()));
            }
        }

        /// <summary>
        /// Only full paths change the folder; a relative name leaves it unchanged.
        /// </summary>
        private void OpenFolder_Click(object sender, RoutedEventArgs e)
        {
            if (Files.IsFullPath(listFiles.SelectedItem.ToString()))
            {
                bd.DisplayFolder = Files.GetFileFolder(listFiles.SelectedItem.ToString());
            }

        }


        private void FileProperties_Click(object sender, RoutedEventArgs e)
        {
            if (Files.IsFullPath(listFiles.SelectedItem.ToString()))
            {
                Files.ShowFileProperties(listFiles.SelectedItem.ToString());
            }
            else
            {
                Files.ShowFileProperties(bd.DisplayFolder + @"\" + listFiles.SelectedItem.ToString());
            }
        }

        private void OpenFolderNew_Click(object sender, RoutedEventArgs e)
        {
            bd.OpenNewWindow(listFiles.SelectedItem.ToString());
        }

        private void listFiles_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            try
            {
                // The string form of the clicked element includes its type, so double-clicks on
                // scroll bars or their rectangles are skipped; any error is ignored.
                string source = e.OriginalSource.ToString().ToLower();
                if (!source.Contains("scroll") && !source.Contains("rectangle"))
                    Open_Click(sender, e);
            }
            catch { }
        }

        private void DeleteFile_Click(object sender, RoutedEventArgs e)
        {
            if (MessageBox.Show("Delete selected file(s)?", "Delete File", System.Windows.MessageBoxButton.YesNo) == MessageBoxResult.Yes)
            {
                foreach (string item in listFiles.SelectedItems)
                {
                    // Path.Combine returns the item unchanged when it is already a full path.
                    Files.Delete(System.IO.Path.Combine(bd.DisplayFolder, item), false, true, 2000);
                }

                // The list is reloaded once after all deletions so removed files disappear.
                bd.RefreshFileList();
            }
        }
    }
}
