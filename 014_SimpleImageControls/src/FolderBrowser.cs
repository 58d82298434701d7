/*
 * Presents a lazily loaded folder tree and keeps it in step with a shared BrowserData object. The
 * roots are Desktop, My Pictures, My Documents and every accessible logical drive. Each node
 * starts with a placeholder child: folder_Expanded swaps it for real subfolders the first time the
 * node opens, and RefreshFolder reloads an open node on demand. Selecting a node rebuilds its full
 * path by walking up the parents and writes it to BrowserData.DisplayFolder, while ExpandToFolder
 * works the other way, opening nodes to match a path; the _IsExpanding and _FolderClicked flags
 * stop each direction from echoing into the other. Mouse and drag handlers record a target node,
 * which the drop logic and the context menu commands then act on through BrowserData or System.IO,
 * and a value converter picks a drive or folder icon from a node header.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Data;
using Simple.FileFunctions;
using Simple.ImageControls.FileModel;

namespace Simple.ImageControls
{
    public partial class FolderBrowser : System.Windows.Controls.UserControl
    {
        /// <summary>
        /// Null placeholder added as the only child of a node not yet loaded, so its expander
        /// shows; folder_Expanded recognises an unloaded node as one whose single child equals this
        /// value.
        /// </summary>
        object dummyNode = null; //must declare this here, cant be in Loaded event of main window
        /// <summary>
        /// Shared data object; it must be assigned through SetDataObject before the selection, drag
        /// or menu handlers run, because they all dereference it.
        /// </summary>
        private BrowserData bd;
        /// <summary>
        /// Set once the root nodes exist, so a repeated Loaded event does not add them twice;
        /// ExpandToFolder does nothing until this is true.
        /// </summary>
        bool _IsReallyLoaded = false;
        /// <summary>
        /// Set when a selection in the tree has already pushed its path to bd, so the next
        /// ExpandToFolder call returns at once. It is also set to stop drag detection after a press
        /// near the right edge, and every left mouse down clears it.
        /// </summary>
        bool _FolderClicked = false;
        /// <summary>
        /// True while code rather than the user opens or reloads nodes; the selection handler then
        /// still builds the path but does not write bd.DisplayFolder.
        /// </summary>
        bool _IsExpanding = false;
        bool _SkipAccessCheck = false;
        /// <summary>
        /// Pointer position at the last left button press, relative to foldersItem; both drag
        /// distance thresholds are measured from it.
        /// </summary>
        private Point _lastMouseDown;
        /// <summary>
        /// draggedItem is the node being dragged inside the tree; _target is the node chosen by a
        /// drop or a right click, and every context menu command works on its folder.
        /// </summary>
        TreeViewItem draggedItem, _target;
        /// <summary>
        /// Files taken from a FileDrop drag, kept until the copy or move menu command consumes
        /// them.
        /// </summary>
        string[] fileList;
        public FolderBrowser()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                bd.HandleErr(ex, true, "");
            }
        }

        /// <summary>
        /// Links the control and the data object both ways, so bd can reach the tree through
        /// FolderTree.
        /// </summary>
        public void SetDataObject(BrowserData fm, bool SkipAccessCheck = false)
        {
            bd = fm;
            bd.FolderTree = this;
            _SkipAccessCheck = SkipAccessCheck;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            //avoid designer errors
            try
            {
                // Builds the root level once: three named nodes whose Tag is their display text,
                // then one node per logical drive that passes Folders.IsFolderAccessible, with
                // Header and Tag both set to the drive root, such as C:\.
                if (!_IsReallyLoaded)
                {
                    //construct tree view
                    var desktopItem = new TreeViewItem();
                    desktopItem.Header = "Desktop";
                    // For the special roots Tag holds the display text; folder_Expanded resolves
                    // these roots by header, while RefreshFolder passes the Tag through
                    // Folders.ReplaceMyFolders.
                    desktopItem.Tag = desktopItem.Header;
                    desktopItem.FontWeight = FontWeights.Normal;
                    // The placeholder child makes the node expandable; its first expansion
                    // replaces it with the real subfolders.
                    desktopItem.Items.Add(dummyNode);
                    desktopItem.Expanded += new RoutedEventHandler(folder_Expanded);
                    foldersItem.Items.Add(desktopItem);

                    var picturesItem = new TreeViewItem();
                    picturesItem.Header = "My Pictures";
                    picturesItem.Tag = picturesItem.Header;
                    picturesItem.FontWeight = FontWeights.Normal;
                    picturesItem.Items.Add(dummyNode);
                    picturesItem.Expanded += new RoutedEventHandler(folder_Expanded);
                    foldersItem.Items.Add(picturesItem);

                    var documentsItem = new TreeViewItem();
                    documentsItem.Header = "My Documents";
                    documentsItem.Tag = documentsItem.Header;
                    documentsItem.FontWeight = FontWeights.Normal;
                    documentsItem.Items.Add(dummyNode);
                    documentsItem.Expanded += new RoutedEventHandler(folder_Expanded);
                    foldersItem.Items.Add(documentsItem);

                    var dr = Directory.GetLogicalDrives();
                    foreach (string d in dr)
                    {
                        if (Folders.IsFolderAccessible(d))
                        {
                            var drItem = new TreeViewItem();
                            drItem.Header = d;
                            drItem.Tag = d;
                            drItem.FontWeight = FontWeights.Normal;
                            drItem.Items.Add(dummyNode);
                            drItem.Expanded += new RoutedEventHandler(folder_Expanded);
                            foldersItem.Items.Add(drItem);
                        }
                    }
                    _IsReallyLoaded = true;
                }
            }
            catch { }//avoid designer error
        }

        /// <summary>
        /// Path built for the node last selected in the tree by foldersItem_SelectedItemChanged.
        /// </summary>
        public string SelectedImagePath { get; set; }

        /// <summary>
        /// Decides whether a folder may appear in the tree. It must not be a system folder
        /// according to Folders.IsSystemFolder, must pass the accessibility check, and must pass
        /// the attribute test below. Any exception, for example from a path that cannot be read,
        /// gives false.
        /// </summary>
        private bool ShowFolder(string CurrentFolder)
        {
            try
            {
                if (!Folders.IsSystemFolder(CurrentFolder) && Folders.IsFolderAccessible(CurrentFolder)) //no system folders
                {
                    var info = new System.IO.DirectoryInfo(CurrentFolder);
                    if (info.Attributes != FileAttributes.Hidden && info.Attributes != FileAttributes.System)//and no hidden folders
                        return true;
                }
                return false;
            }
            catch
            { return false; }
        }

        /// <summary>
        /// Opens the tree along a path without a user click. Example: C:\Photos\2020 is lowered to
        /// c:\photos\2020 and split into c:, photos and 2020. The root whose lowered header equals
        /// c:\ is expanded and every other root is collapsed. Then photos is matched among that
        /// root's children, then 2020 among the children of photos, and each match is expanded,
        /// selected and scrolled into view.
        /// </summary>
        public void ExpandToFolder(string CurrentFolder)
        {  
            // A click in the tree has just sent its path to bd, so this call is the echo of that
            // selection and is skipped once.
            if (_FolderClicked)//user clicked on folder in tree 
            {
                _FolderClicked = false;
                return;
            }
            if (String.Empty != CurrentFolder && CurrentFolder != null && _IsReallyLoaded)
            {
                // Lowered so that comparing with lowered headers is case-insensitive; the special
                // folder paths are lowered too before Replace.
                CurrentFolder = CurrentFolder.ToLower();
                if (ShowFolder(CurrentFolder))
                {
                    TreeViewItem selTvi = null;
                    try
                    {
                        //replace system folders
                        try
                        {
                            // Maps the Documents and Pictures folders onto the root headers, so a
                            // path under the Documents folder splits into My Documents followed by
                            // its subfolders; Desktop paths are not mapped and are found through
                            // their drive node.
                            CurrentFolder = CurrentFolder.Replace(Environment.GetFolderPath(Environment.SpecialFolder.Personal).ToLower(), "My Documents");
                            CurrentFolder = CurrentFolder.Replace(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures).ToLower(), "My Pictures");
                        }
                        catch { }

                        char[] delimiterChars = { '\\' };
                        string[] words = CurrentFolder.Split(delimiterChars);
                        selTvi = null;
                        // Selecting and expanding nodes below fires the selection handler; this
                        // flag keeps it from writing DisplayFolder back to bd while the walk runs.
                        _IsExpanding = true;
                        using (new WaitCursor())
                        {
                            string findPath;
                            // Splitting on the backslash strips it from a drive root, so c: is
                            // turned back into c:\ to match a drive header; the My Documents and
                            // My Pictures headers have no backslash.
                            if (!words[0].StartsWith("My"))
                                findPath = words[0] + "\\"; //add back the deleted \; but not for My Documents and My Pictures
                            else findPath = words[0];
                            findPath = findPath.ToLower();
                            foreach (TreeViewItem tvi in foldersItem.Items)
                            {
                                if (tvi.Header.ToString().ToLower() == findPath)
                                {
                                    // Setting IsExpanded raises Expanded, so folder_Expanded loads
                                    // this node's children before the next path segment is
                                    // searched for among them.
                                    tvi.IsExpanded = true;
                                    selTvi = tvi;
                                }
                                else
                                {
                                    tvi.IsExpanded = false;
                                }
                            }

                            //start at 1
                            if (selTvi != null)
                                for (int i = 1; i < words.Count(); i++)
                                {
                                    // Each later segment is matched only among the children of the
                                    // node found for the segment before it; when a segment has no
                                    // match, selTvi stays where it was and the next segment is
                                    // searched under that same node.
                                    findPath = words[i];
                                    foreach (TreeViewItem tvi in selTvi.Items)
                                    {
                                        if (tvi.Header.ToString().ToLower() == findPath)
                                        {
                                            tvi.IsExpanded = true;
                                            selTvi = tvi;
                                            selTvi.IsSelected = true;
                                            selTvi.BringIntoView();
                                            break;
                                        }
                                    }
                                }
                        }
                        _IsExpanding = false;
                    }
                    catch 
                    {  
                        // A failure still clears the flag; otherwise later user selections would
                        // stop updating bd.
                        _IsExpanding = false; 
                    }
                }
            }
        }

        /// <summary>
        /// Lazy loader attached to every node. Its body runs only while the node holds just the
        /// placeholder, so repeated expansions do nothing. Root nodes with the three special
        /// headers resolve to the Desktop, Documents and Pictures folders, and drives and
        /// subfolders use the full path kept in Tag.
        /// </summary>
        private void folder_Expanded(object sender, RoutedEventArgs e)
        {
            var item = (TreeViewItem)sender;
            if (item.Items.Count == 1 && item.Items[0] == dummyNode)
            {
                // The placeholder is removed before the read, so if GetDirectories fails the node
                // stays empty and is not retried until RefreshFolder reloads it.
                item.Items.Clear();
                try
                {
                    string fullPath;
                    if (item.Parent is TreeView)
                    {
                        if (item.Header.ToString() == "My Documents")
                        {
                            fullPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                        }
                        else if (item.Header.ToString() == "My Pictures")
                        {
                            fullPath = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                        }
                        else if (item.Header.ToString() == "Desktop")
                            fullPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop);
                        else 
                            fullPath = item.Tag.ToString();
                    }
                    else
                        fullPath = item.Tag.ToString();

                    foreach (string s in Directory.GetDirectories(fullPath))
                    {
                        //skip system folders
                        if (ShowFolder(s))
                        {
                            var subitem = new TreeViewItem();
                            // Header is the last path segment, so C:\Photos\2020 shows as 2020,
                            // while Tag keeps the full path for later expansion and refresh.
                            subitem.Header = s.Substring(s.LastIndexOf("\\") + 1); //makes it look better
                            subitem.Tag = s;                          
                            subitem.FontWeight = FontWeights.Normal;
                            subitem.Items.Add(dummyNode);
                            subitem.Expanded += new RoutedEventHandler(folder_Expanded);
                            item.Items.Add(subitem);
                        }
                    }
                }
                catch (Exception) 
                { 
                }
            }
        }
        /// <summary>
        /// Reloads one node's subfolders, or the selected node's when item is null. A closed node
        /// is only opened, which loads it only if it still holds the placeholder. An open node is
        /// cleared and filled again from its Tag, and each new child gets a placeholder of its own.
        /// </summary>
        public void RefreshFolder(TreeViewItem item)
        {
            // Opening or filling nodes here can change the selection; the flag keeps that from
            // reaching bd.DisplayFolder.
            _IsExpanding = true;
            if (item == null)
            {
                item = (TreeViewItem)foldersItem.SelectedItem;
            }
            if (item != null)
            {
                if (!item.IsExpanded)
                    item.IsExpanded = true;
                else
                {
                    item.Items.Clear();
                    try
                    {
                        // This reads the folder from Tag. For the special root nodes, Tag holds
                        // the display text, which ReplaceMyFolders turns into the folder.
                        foreach (string s in Directory.GetDirectories(Folders.ReplaceMyFolders(item.Tag.ToString())))
                        {
                            //skip system folders
                            if (ShowFolder(s))
                            {
                                var subitem = new TreeViewItem();
                                subitem.Header = s.Substring(s.LastIndexOf("\\") + 1); //makes it look better
                                subitem.Tag = s;
                                subitem.FontWeight = FontWeights.Normal;
                                subitem.Items.Add(dummyNode);
                                subitem.Expanded += new RoutedEventHandler(folder_Expanded);
                                item.Items.Add(subitem);
                            }
                        }
                    }
                    catch (Exception) { }
                }
            }
            _IsExpanding = false;
        }

        /// <summary>
        /// Turns the selected node into a full path by walking up the parents and prepending each
        /// header. Example: 2020 under Photos under C:\ gives 2020, then Photos\2020; C:\ ends with
        /// a backslash, so no delimiter is added and the result is C:\Photos\2020. Nothing happens
        /// while bd reports a folder load or disabled updates.
        /// </summary>
        private void foldersItem_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            if (bd.FolderLoading || bd.DisableUpdate)
                return;
            TreeViewItem item = (TreeViewItem)((TreeView)sender).SelectedItem;
            if (item != null)
            {
                // Opening the selected node also loads its subfolders through folder_Expanded.
                item.IsExpanded = true;
                SelectedImagePath = "";
                string tvText = "";
                string pathDelimiter = "";
                do
                {
                    //convert path back to My Drive
                    if (item.Parent is TreeView)
                        tvText = Folders.ReplaceMyFolders(item.Header.ToString());
                    else tvText = item.Header.ToString();
                    // The delimiter is set only once the walk moves up a level; a drive header
                    // already ends in a backslash, so the delimiter is cleared to avoid a doubled
                    // separator.
                    if (tvText.EndsWith("\\")) //disk drive does not need delimiter;
                        pathDelimiter = "";
                    SelectedImagePath = tvText + pathDelimiter + SelectedImagePath;
                    if (!item.Parent.GetType().Equals(typeof(TreeView)))
                    {
                        item = (TreeViewItem)item.Parent;//move up the path             
                        pathDelimiter = "\\";
                    }
                    else
                        break;
                } while (true);

                if (!_IsExpanding)
                {
                    // Marks that bd is being updated from the tree, so a following ExpandToFolder
                    // call returns once without walking the tree again.
                    _FolderClicked = true;
                    bd.DisplayFolder = SelectedImagePath;
                }
                else
                    tvText = SelectedImagePath;
            }
            e.Handled = true;
        }

        /// <summary>
        /// Same upward walk as the selection handler, returning the full folder path of a node, or
        /// null for a null node; drag, drop and the context menu commands resolve their folders
        /// through it.
        /// </summary>
        private string GetNodePath(TreeViewItem tvi)
        {
            TreeViewItem item = tvi;
            string s = string.Empty;
            if (item == null)
            {
                return null;
            }
            else
            {
                string tvText = "";
                string pathDelimiter = "";
                //get node selected path
                do
                {
                    //convert path back to My Drive
                    if (item.Parent.GetType().Equals(typeof(TreeView)))
                        tvText = Folders.ReplaceMyFolders(item.Header.ToString());
                    else tvText = item.Header.ToString();
                    if (tvText.EndsWith("\\")) //disk drive does not need delimiter;
                        pathDelimiter = "";
                    s = tvText + pathDelimiter + s;
                    if (!item.Parent.GetType().Equals(typeof(TreeView)))
                    {
                        item = (TreeViewItem)item.Parent;//move up the path             
                        pathDelimiter = "\\";
                    }
                    else
                        break;
                } while (true);

                return s;
            }
        }

        private void dockContentFolder_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            foldersItem.BringIntoView();//keeps the horizonal scrolling it wants to mess up
        }

        #region Drag/Drop
        /// <summary>
        /// While something is dragged over the tree and the pointer is more than 50 units from the
        /// last press on either axis, this handler shows the destination path in bd.StatusMessage.
        /// It allows Move unless CheckDropTarget refuses, and keeps any FileDrop list for the drop
        /// handler.
        /// </summary>
        private void foldersItem_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                Point currentPosition = e.GetPosition(foldersItem);
                if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 50.0) ||
                    (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 50.0))
                {
                    TreeViewItem tvi = GetNearestContainer(e.OriginalSource as UIElement);
                    var name = GetNodePath(tvi);
                    if (!string.IsNullOrEmpty(name))
                        bd.StatusMessage = "Copy to " + GetNodePath(tvi);
                    else bd.StatusMessage = "";
                    if (CheckDropTarget(draggedItem, tvi))
                    {
                        e.Effects = DragDropEffects.Move;
                        // Files dragged in from outside are captured only here; foldersItem_Drop
                        // needs fileList to be non-null before it offers the copy and move menu.
                        if (e.Data.GetDataPresent(DataFormats.FileDrop))
                            fileList = (string[])e.Data.GetData(DataFormats.FileDrop);
                    }
                    else
                    {
                        e.Effects = DragDropEffects.None;
                    }
                }
                e.Handled = true;
            }
            catch (Exception ex) { bd.HandleErr(ex, true, ""); }
        }

        /// <summary>
        /// Records the node under the pointer as _target for a tree drag or a file drop. For files
        /// the copy or move is deferred: the context menu opens in drag mode, and FileCopy_Click or
        /// FileMove_Click performs it. For a tree drag, the Move effect set here is what DoDragDrop
        /// returns to foldersItem_MouseMove.
        /// </summary>
        private void foldersItem_Drop(object sender, DragEventArgs e)
        {
            try
            {
                e.Effects = DragDropEffects.None;
                e.Handled = true;
                TreeViewItem tvi = GetNearestContainer(e.OriginalSource as UIElement);
                if (tvi != null)
                {
                    // Verify that this is a valid drop and then store the drop target
                    if (draggedItem != null || e.Data.GetDataPresent(DataFormats.FileDrop))
                    {
                        _target = tvi;
                        e.Effects = DragDropEffects.Move;
                    }
                }
                if (fileList != null && _target != null && !FileCopyContext.IsOpen)
                {                  
                    ShowFileCopyContext(true);                   
                }
            }
            catch (Exception ex) { bd.HandleErr(ex, true, ""); }
        }

        /// <summary>
        /// Starts a drag of the selected node once the left button is held and the pointer has
        /// moved more than 150 units on either axis from the press. DoDragDrop blocks until the
        /// drop finishes; if it ends in Move with a target whose header differs, MoveItem asks the
        /// user and then moves the folder on disk.
        /// </summary>
        private void foldersItem_MouseMove(object sender, MouseEventArgs e)
        {
            try
            {
                //Only capturing LeftButton is important otherwise we hijack the scrolling funcitonality of the BulkObservableCollection
                if (e.LeftButton == MouseButtonState.Pressed && !_FolderClicked)
                {
                    Point currentPosition = e.GetPosition(foldersItem);
                    // A press within 25 units of the right edge is taken as the vertical
                    // scrollbar; setting _FolderClicked blocks drag detection until the next left
                    // press clears it.
                    if ((_lastMouseDown.X) > (foldersItem.ActualWidth - 25))
                    {
                        _FolderClicked = true;
                        return;//ignore vert scrollbar drag
                    }
                    if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 150.0) ||
                        (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 150.0))
                    {
                        draggedItem = (TreeViewItem)foldersItem.SelectedItem;
                        if (draggedItem != null)
                        {
                            DragDropEffects finalDropEffect = DragDrop.DoDragDrop(foldersItem, foldersItem.SelectedValue,
                                                                                  DragDropEffects.Move);
                            //checking target is not null and item is dragging
                            //(moves heirArchy code to not executed on ctrl c ctrl v)
                            if ((finalDropEffect == DragDropEffects.Move) && (_target != null))
                            {
                                // A drop onto a node with the same header ends here and nothing is
                                // moved.
                                if (draggedItem.Header.ToString().Equals(_target.Header.ToString()))
                                    return;
                                MoveItem(draggedItem, _target);
                                _target = null;
                                draggedItem = null;
                            }
                        }
                    }
                }
            }
            catch (Exception ex) { bd.HandleErr(ex, true, ""); }
        }

        /// <summary>
        /// Same distance test and drop check as foldersItem_DragOver, but skipped while the copy
        /// menu is open, and with no status text and no file capture.
        /// </summary>
        private void treeView_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                if (!FileCopyContext.IsOpen)
                {
                    Point currentPosition = e.GetPosition(foldersItem);
                    if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 50.0) ||
                        (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 50.0))
                    {
                        TreeViewItem tvi = GetNearestContainer(e.OriginalSource as UIElement);
                        if (CheckDropTarget(draggedItem, tvi))
                        {
                            e.Effects = DragDropEffects.Move;
                        }
                        else
                        {
                            e.Effects = DragDropEffects.None;
                        }
                    }
                }
                e.Handled = true;
            }
            catch (Exception ex) { bd.HandleErr(ex, true, ""); }
        }

        /// <summary>
        /// A left press records the drag origin and re-enables drag detection. A right press makes
        /// the node under the pointer the menu target and opens the menu in its non-drag layout.
        /// </summary>
        private void foldersItem_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
            {
                this._lastMouseDown = e.GetPosition(foldersItem);
                _FolderClicked = false;
            }
            if (e.ChangedButton == MouseButton.Right)
            {
                // Null when the press is outside any node; GetNodePath then returns null, and the
                // commands that check _target do nothing.
                _target = GetNearestContainer(e.OriginalSource as UIElement);
                ShowFileCopyContext(false);
            }
        }

        private void foldersItem_MouseUp(object sender, MouseButtonEventArgs e)
        {

        }

        private void foldersItem_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Passes the folder currently shown by bd, not the node under the pointer.
            bd.OpenImageInDefaultApp(bd.DisplayFolder);
        }

        /// <summary>
        /// A drop is allowed when either node is missing or the headers differ, so a drop onto a
        /// node with the same name is refused even in another folder.
        /// </summary>
        private bool CheckDropTarget(TreeViewItem _sourceItem, TreeViewItem _targetItem)
        {
            //Check whether the target item is meeting your condition
            bool dropAllowed = false;

            if (_targetItem == null || _sourceItem == null)
                dropAllowed = true;
            else if (!_sourceItem.Header.ToString().Equals(_targetItem.Header.ToString()))
                dropAllowed = true;
            else
                dropAllowed = false;
            return dropAllowed;
        }

        /// <summary>
        /// This method searches up the visual tree  
        /// to get the required object type from child.  
        /// </summary>  
        /// <typeparam name="TObject">
        /// The object type to search for </typeparam>  
        /// <param name="child">
        /// The visual child</param>  
        /// <returns>
        /// </returns>  
        static TObject FindVisualParent<TObject>(UIElement child) where TObject : UIElement
        { 
            // The search starts from the parent, so child itself is never returned even if it is a
            // TObject; recursion stops at the first match or at the top of the visual tree.
            if (child == null) 
                return null; 
 
            // get parent item             
            UIElement parent = VisualTreeHelper.GetParent(child) as UIElement;

            // we've reached the end of the tree  
            if (parent == null) 
                return null; 
 
            // check if the parent matches the type we're looking for  
            TObject parentOfType = parent as TObject;
            if (parentOfType != null) 
            { 
                return parentOfType; 
            } 
            else 
            { 
                // use recursion to proceed with next level  
                return FindVisualParent<TObject>(parent);
            } 
        }

        /// <summary>
        /// Method to return the treeview node (item) where the mouse is
        /// </summary>
        /// <param name="element"></param>
        /// <returns></returns>
        private TreeViewItem GetNearestContainer(UIElement element)
        {
            // Unlike FindVisualParent, the element itself counts, so a TreeViewItem passed in is
            // returned as is; otherwise visual parents are climbed until one is a TreeViewItem, or
            // null when none is left.
            TreeViewItem container = element as TreeViewItem;
            while ((container == null) && (element != null))
            {
                element = VisualTreeHelper.GetParent(element) as UIElement;
                container = element as TreeViewItem;
            }
            return container;
        }

        private Point GetPosition(Visual element)
        {
            return element.TransformToAncestor(element).Transform(new Point(0, 0));
        }

        /// <summary>
        /// After the user answers yes, moves the dragged folder into the target folder, keeping its
        /// name. Example: source C:\a\b dropped on target D:\x gives D:\x\b. The target node is
        /// then reloaded, bd is pointed at the new location, and the old node is removed from its
        /// parent node or, when no TreeViewItem lies above it, from the root list.
        /// </summary>
        private void MoveItem(TreeViewItem _sourceItem, TreeViewItem _targetItem)
        {
            //Asking User whether he wants to move the Dragged node into Target node.
            if (Simple.ControlLibrary.Dialogs.MsgBoxYesNo("Would you like to move " + _sourceItem.Header.ToString() + " into " + _targetItem.Header.ToString(), ""))
            {
                try
                {
                    var src = GetNodePath(_sourceItem);
                    var dst = GetNodePath(_targetItem);
                    dst = dst + @"\" + src.Substring(src.LastIndexOf("\\") + 1);
                    Directory.Move(src, dst);
                    RefreshFolder(_targetItem);
                    //update datagrid
                    bd.DisplayFolder = dst;

                    //see if parent exists; remove from parent if it isn't a hierarchy
                    TreeViewItem parent = FindVisualParent<TreeViewItem>(_sourceItem);
                    // FindVisualParent skips the node itself, so null means the source sits at the
                    // root level of foldersItem.
                    if (parent == null) //else its a custom node
                    {
                        foldersItem.Items.Remove(_sourceItem);
                    }
                    else
                    {
                        parent.Items.Remove(_sourceItem);
                    }
                }
                catch (Exception ex) { bd.HandleErr(ex, true, ""); }
            }

        }

        //Reccursive method to add the Child Items to the target node.
        public void addChild(TreeViewItem _sourceItem, TreeViewItem _targetItem)
        {
            // Copies headers only: the new nodes get no Tag and no Expanded handler. An unloaded
            // child list holds the null placeholder, which arrives here as null and is skipped by
            // this check.
            if (_sourceItem != null)
            { 
                TreeViewItem _item = new TreeViewItem();
                _item.Header = _sourceItem.Header;
                _targetItem.Items.Add(_item);
                foreach (TreeViewItem _child in _sourceItem.Items)
                {
                    addChild(_child, _item);
                }
            }
        }

        #endregion //Drag/Drop

        #region File copy context methods

        /// <summary>
        /// Copies the dragged files into the drop target; clearing fileList means a later drop
        /// shows the menu only after a new file list has been captured.
        /// </summary>
        private void FileCopy_Click(object sender, RoutedEventArgs e)
        {
            bd.DropFiles(fileList, false, "", GetNodePath(this._target));
            fileList = null;
        }

        /// <summary>
        /// Same as FileCopy_Click, but with the move flag set.
        /// </summary>
        private void FileMove_Click(object sender, RoutedEventArgs e)
        {
            bd.DropFiles(fileList, true, "", GetNodePath(this._target));
            fileList = null;
        }

        private void ClipboardCopy_Click(object sender, RoutedEventArgs e)
        {
            // Hands the target folder to bd.CopyFiles; the second argument is false here for copy
            // and true in ClipboardCut_Click for cut.
            bd.CopyFiles(GetNodePath(_target),false);
        }

        private void ClipboardCut_Click(object sender, RoutedEventArgs e)
        {
            bd.CopyFiles(GetNodePath(_target), true);
        }

        private void ClipboardPaste_Click(object sender, RoutedEventArgs e)
        {
            // Pastes into the target folder, then reloads that node so the new subfolders appear.
            bd.PasteFolder(GetNodePath(_target));
            RefreshFolder(_target);
        }

        /// <summary>
        /// The visibility of FileCopy shows which mode the menu is in. When the requested mode
        /// differs, every item's visibility is flipped, so visible items hide and hidden ones show.
        /// Example: a right click, with DragDrop false, while FileCopy is visible flips all items,
        /// which hides FileCopy.
        /// </summary>
        private void ShowFileCopyContext(bool DragDrop)
        {
            if ((DragDrop && FileCopy.Visibility == Visibility.Collapsed) || (!DragDrop && FileCopy.Visibility == Visibility.Visible))//show the proper menus
            {
                foreach (MenuItem item in FileCopyContext.Items)
                {
                    if (item.Visibility == Visibility.Collapsed)
                    {
                        item.Visibility = Visibility.Visible;
                    }
                    else item.Visibility = Visibility.Collapsed;
                }
            }
            // Paste is enabled only when the clipboard holds a file drop list.
            if (Clipboard.ContainsFileDropList())
            {
                ClipboardPaste.IsEnabled = true;
            }
            else ClipboardPaste.IsEnabled = false;
            FileCopyContext.IsOpen = true;
        }

        private void NewFolder_Click(object sender, RoutedEventArgs e)
        {
            // Creates the folder inside bd.DisplayFolder rather than inside _target, then reloads
            // the selected node; an empty or null name does nothing.
            string NewFolder = Simple.ControlLibrary.Dialogs.GetInputBox("Enter the new folder name.", "",Simple.ControlLibrary.Dialogs.GetCurrentWindow(null));
            if (!string.IsNullOrEmpty(NewFolder))
            {
                try
                {
                    Directory.CreateDirectory(bd.DisplayFolder + @"\" + NewFolder);
                    RefreshFolder((TreeViewItem)this.foldersItem.SelectedItem);
                }
                catch (Exception ex) { bd.HandleErr(ex, true, ""); }
            }
        }

        private void FolderExplore_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Passes the target folder's path to Process.Start; any failure is ignored.
                if (_target!=null)
                System.Diagnostics.Process.Start(GetNodePath(_target));
            }
            catch { }
        }

        private void FolderProperties_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Passes the target folder's path to Files.ShowFileProperties; errors are
                // swallowed.
                if (_target != null)
                    Simple.FileFunctions.Files.ShowFileProperties(GetNodePath(_target));
            }
            catch { }
        }

        private void OpenFolderNew_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Asks bd to open the target folder in a new window; errors are swallowed.
                if (_target != null)
                    bd.OpenNewWindow(GetNodePath(_target));
            }
            catch { }
        }

        /// <summary>
        /// Deletes the target folder and everything in it after confirmation. bd is first moved to
        /// the parent folder so it does not show the folder being removed; if the delete fails and
        /// the folder still exists, bd goes back to it before the error is reported. The parent
        /// node is reloaded either way, and a folder that no longer exists just triggers that
        /// reload, which drops the stale node.
        /// </summary>
        private void DeleteFolder_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string DelFolder = GetNodePath(_target);
                if (Directory.Exists(DelFolder))
                {
                    if (Simple.ControlLibrary.Dialogs.MsgBoxYesNo("This folder and all subfolders and files will be deleted. Are you sure?" + Environment.NewLine + DelFolder, "Confirm Delete"))
                    {
                        bd.DisplayFolder = GetNodePath((TreeViewItem)_target.Parent);
                        try
                        {
                            Directory.Delete(DelFolder, true);
                        }
                        catch (Exception ex)
                        {
                            if (Directory.Exists(DelFolder))
                                bd.DisplayFolder = DelFolder;
                            bd.HandleErr(ex, true, "");
                        }
                        RefreshFolder((TreeViewItem)_target.Parent);
                    }
                }
                else
                {
                    RefreshFolder((TreeViewItem)_target.Parent);
                }
                     
            }
            catch { }
        }

        private void RefreshContext_Click(object sender, RoutedEventArgs e)
        {
            // Asks bd to refresh its own view; no tree nodes are reloaded here.
            bd.RefreshFolder();
        }

        /// <summary>
        /// Renames the target folder in place. Example: C:\a\old splits at the last backslash into
        /// C:\a\ and old; entering new moves it to C:\a\new. If bd was showing the renamed folder,
        /// it is blanked during the move and pointed at the new path afterwards, and the parent
        /// node is reloaded.
        /// </summary>
        private void RenameFolder_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                string DirSource = GetNodePath(_target);
                int pos = DirSource.LastIndexOf("\\") + 1;
                string DirPath = DirSource.Substring(0, pos);
                string DirName = DirSource.Substring(pos);
                string NewName = Simple.ControlLibrary.Dialogs.GetInputBox("Enter new folder name", DirName,null);
                // Skips empty input and any name the path already ends with, which covers the
                // unchanged name.
                if (!DirSource.EndsWith(NewName) && !string.IsNullOrEmpty(NewName))//NewName has been entered and different than current
                {
                    string DirDest = System.IO.Path.Combine(DirPath, NewName);
                    if (bd.DisplayFolder == DirSource)
                        bd.DisplayFolder = "";
                    Directory.Move(DirSource, DirDest);
                    if (_target.Parent != null)
                        RefreshFolder((TreeViewItem)_target.Parent);
                    if (bd.DisplayFolder.Length==0)
                        bd.DisplayFolder = DirDest;
                     
                }
            }
            catch { }
        }
        #endregion //file copy context
    }

    #region Converters
    /// <summary>
    /// Applied to node headers: drive roots such as C:\ contain a backslash and get diskdrive.png,
    /// and every other header gets folder.png, loaded as a pack resource from the assembly named by
    /// ApplicationInfo.AssemblyName. A null, empty or non-string value yields null.
    /// </summary>
    [ValueConversion(typeof(string), typeof(bool))]
    public class HeaderToImageConverter : IValueConverter
    {
        /// <summary>
        /// Single shared instance of the converter.
        /// </summary>
        public static HeaderToImageConverter Instance = new HeaderToImageConverter();
        #region IValueConverter Members
         
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            if (String.IsNullOrEmpty(value as string))
            {
                return null;
            }

            string strValue = value as string;
            string resourceName;

            if (strValue.Contains(@"\")) //disk drive
                resourceName = "diskdrive";
            else resourceName = "folder";
            resourceName = "Images/" + resourceName + ".png";
            return new BitmapImage(new Uri("pack://application:,,,/" + Simple.FileFunctions.ApplicationInfo.AssemblyName + ";component/" + resourceName));
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // One-way only: turning an image back into a header is not supported.
            throw new NotSupportedException("Cannot convert back");
        }
        #endregion
    }
    #endregion
}
