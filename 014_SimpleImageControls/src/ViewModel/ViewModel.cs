/*
 * Builds and caches the data behind every application control: groups, buttons, split buttons and
 * their menu entries, toggles, text boxes, sliders, combo boxes, color pickers, radio buttons and
 * application-menu entries. Each entry can carry a label, 16- and 32-pixel image URIs, tooltip
 * text, a key tip and a command. Every public static property follows the same steps under one
 * shared lock: it looks up its own string key in a private dictionary, builds the item on first
 * request, stores it and then returns that same stored instance on every later call. Image paths
 * come from a lazily cached pack URI base that names the running assembly. Commands come either
 * from the shared BrowserData field bd or from the built-in WPF ApplicationCommands and
 * NavigationCommands sets.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using Simple.ImageControls.FileModel;

namespace Simple.ImageControls.ViewModel
{
    /// <summary>
    /// Static holder with no instances. All items, the lock, the URI cache and bd are process-wide,
    /// so every caller in the application shares one set of control data objects.
    /// </summary>
    public static class ViewModel
    {
        /// <summary>
        /// Holds the pack URI prefix once it is built. Until the first read of _uriBase it stays
        /// empty, and the property treats an empty or null value as "not built yet".
        /// </summary>
        private static string _uriBaseCache = "";
        /// <summary>
        /// A compile-time constant. Any code that reads it gets the literal copied in at build
        /// time, so changing it needs a rebuild of every assembly that uses it.
        /// </summary>
        private const string HelpFooterTitle = "Press F1 for more help.";

        private static string _uriBase
        {
            get
            {
                // The assembly name is read only on this first pass. After that the cached string
                // is returned as is, so a later change in what ApplicationInfo reports is never
                // picked up. Every getter in this class reads _uriBase inside the shared lock,
                // which keeps this check and set from racing.
                if (string.IsNullOrEmpty(_uriBaseCache))
                {
                    // Uses the standard WPF pack URI form. "application:,,," names the application
                    // package, and ";component/" introduces a path inside the named assembly. The
                    // result always ends in a slash, so callers append relative paths such as
                    // "Images/X.png" directly.
                    _uriBaseCache = "pack://application:,,,/" + Simple.FileFunctions.ApplicationInfo.AssemblyName + ";component/";

                }
                // Returns the same cached string on every call after the first. The string is
                // never rebuilt while the process runs.
                return _uriBaseCache;
            }
        }

        //specific items
        public static BrowserData bd = new BrowserData();
        /// <summary>
        /// One lock guards _dataCollection for every property. Each getter does its contains-check,
        /// creation, store and final read inside it, so two threads asking for the same key at once
        /// still end up with a single shared instance. bd is a public, assignable field. Items copy
        /// bd's command references only when they are first built, so assigning a new BrowserData
        /// later leaves already cached items pointing at the old commands.
        /// </summary>
        private static object _lockObject = new object();

        //controls data collection
        private static Dictionary<string, ControlData> _dataCollection = new Dictionary<string, ControlData>();
        //EFFECTS: Returns DataCollection that has all of the control data for the application.
        //REQUIRES: DataCollection is a valid Dictionary(of String, ControlData)
        //MODIFIES: None

        public static ControlData AppMenuHelp
        {
            // Application-menu Help entry. Its key "AppMenuHelp" differs from the Help button's
            // key "Help". The two therefore live side by side as different classes: this one holds
            // only the 32-pixel image as SmallImage, the button holds both sizes. Both run
            // ApplicationCommands.Help, whose built-in gesture is F1.
            get
            {
                // The lock covers the whole getter, including the final dictionary read. Without
                // it, two first callers could each build an item and the second store would
                // replace the instance the first caller already returned.
                lock (_lockObject)
                {
                    string key = "AppMenuHelp";

                    // Two lookups (ContainsKey, then the indexer) are acceptable here only because
                    // nothing else can touch the dictionary while the lock is held. Every property
                    // uses this same test, so an item is built at most once per key.
                    if (!_dataCollection.ContainsKey(key))
                    {
                        // The description string becomes the tooltip body. Application-menu items
                        // here set no tooltip title except Print, so this text is all the tooltip
                        // shows.
                        string description = "Open the manual (PDF)";

                        // ApplicationMenuItemData takes the 32-pixel image as its SmallImage; the
                        // Help button below uses Help_16.png for the same slot. The item is fully
                        // configured by the object initializer before it is stored.
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Help",
                            SmallImage = new Uri(_uriBase + "Images/Help_32.png"),
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Help,
                            KeyTip = "H"
                        };
                        // The store happens after the item is complete. Any caller that later
                        // reaches the return below gets the finished object. Indexer assignment
                        // would overwrite, but the check above means it runs only once per key.
                        _dataCollection[key] = item;
                    }
                    // Return type is the base ControlData. Callers that need members of
                    // ApplicationMenuItemData, ButtonData and the other subclasses must cast.
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Application-menu Print entry, stored under "AppMenuPrint". The PrintButton property
        /// keeps a separate item under "PrintButton", and both run ApplicationCommands.Print. The
        /// print routing is decided wherever handlers for that routed command are bound, not in
        /// these items.
        /// </summary>
        public static ControlData AppMenuPrint
        {
            get
            {
                lock (_lockObject)
                {
                    // The key is used only for the dictionary. Renaming it only changes caching,
                    // but two properties that shared one key would both return whichever item was
                    // built first.
                    string key = "AppMenuPrint";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Print selected files or pages";

                        // Unlike the Help entry, this one sets a ToolTipTitle ("Print Selected")
                        // that differs from its Label ("Print").
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Print",
                            SmallImage = new Uri(_uriBase + "Images/Print_32.png"),
                            ToolTipTitle = "Print Selected",
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Print,
                            KeyTip = "P"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Application-menu "Restore Default Layout" entry. No Command is assigned, so the item
        /// carries no command of its own. The RestoreLayout button further down holds
        /// bd.RestoreLayoutCommand in a separate item.
        /// </summary>
        public static ControlData AppMenuDefault
        {
            get
            {
                lock (_lockObject)
                {
                    // The key string is used exactly as written. Only its uniqueness among the
                    // keys in this class matters.
                    string key = "AppMenuDefaualt";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Restore Default Layout";

                        // Label and tooltip description are the same text. KeyTip "D" is set with
                        // no command attached.
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Restore Default Layout",
                            SmallImage = new Uri(_uriBase + "Images/Default_32.png"),
                            ToolTipDescription = description,
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Application-menu license entry. Like AppMenuDefault it is built without a Command, so
        /// selecting it triggers nothing through this data object alone.
        /// </summary>
        public static ControlData AppMenuActivate
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "AppMenuActivate";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Activate/Transfer License";

                        // Label and description both read "Activate/Transfer License". The image
                        // comes from Activate_32.png used as the small image.
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Activate/Transfer License",
                            SmallImage = new Uri(_uriBase + "Images/Activate_32.png"),
                            ToolTipDescription = description,
                            KeyTip = "A"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Application-menu Exit entry. It is bound to the built-in ApplicationCommands.Close
        /// routed command and shows the X_Red_32 image with key tip "X".
        /// </summary>
        public static ControlData AppMenuExit
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "AppMenuExit";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Exit";

                        // The description "Exit" doubles as the whole tooltip, since no
                        // ToolTipTitle is set for this item.
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Exit",
                            SmallImage = new Uri(_uriBase + "Images/X_Red_32.png"),
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Close,
                            KeyTip = "X"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Help button for the main control area. Label = key, so the key "Help" is also the
        /// visible caption. Renaming the key here changes both the cache entry and the text the
        /// user sees.
        /// </summary>
        public static ControlData Help
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Help";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Open the manual (PDF)";

                        // Sets both image sizes, unlike the application-menu variant. The trailing
                        // comma after Command is legal in a C# object initializer.
                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Help_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Help_32.png"),
                            ToolTipDescription = description,
                            KeyTip = "H",
                            Command = ApplicationCommands.Help,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Group header item for the clipboard controls. GroupData takes its header text through
        /// the constructor, here the key "Clipboard". It carries a two-letter key tip "ZC" rather
        /// than a single letter.
        /// </summary>
        public static ControlData Clipboard
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Clipboard";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        // The key is passed to the GroupData constructor. Changing the dictionary
                        // key would therefore also change the group's header text.
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/Paste_16x16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Paste_32x32.png"),                            
                            KeyTip = "ZC"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Paste button with only a 16-pixel image. It runs ApplicationCommands.Paste, whose
        /// built-in gesture Ctrl+V matches the tooltip title.
        /// </summary>
        public static ControlData Paste
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Paste";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        // The shortcut shown in the title is only text. The actual gesture comes
                        // from the routed command itself.
                        string title = "Paste (Ctrl+V)";
                        string description = "Paste files/pages from clipboard to current folder or document.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Paste_16x16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Paste,
                            KeyTip = "V",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Cut button bound to ApplicationCommands.Cut (built-in gesture Ctrl+X, as the title
        /// says). Like Paste it has no large image.
        /// </summary>
        public static ControlData Cut
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Cut";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Cut (Ctrl+X)";
                        string description = "Move selected files/pages using Cut to Clipboard.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Cut_16x16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Cut,
                            KeyTip = "X",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }

            }
        }

        /// <summary>
        /// Plain Copy button stored under "Copy". ClipCopy below builds a separate split-button
        /// item under "ClipCopy" with the same images and command, so both can exist at once.
        /// </summary>
        public static ControlData Copy
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Copy";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Copy (Ctrl+C)";
                        string description = "Copy selected files/pages using Copy to Clipboard.";

                        // LargeImage is listed before SmallImage here. Initializer order makes no
                        // difference, because the properties are independent.
                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            LargeImage = new Uri(_uriBase + "Images/Copy_32x32.png"),
                            SmallImage = new Uri(_uriBase + "Images/Copy_16x16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Copy,
                            KeyTip = "C",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }

            }
        }
        
        /// <summary>
        /// Copy split button. The main part runs ApplicationCommands.Copy. The drop-down part gets
        /// its own tooltip (mentioning region and text) and key tip "P", set after construction.
        /// </summary>
        public static ControlData ClipCopy
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "ClipCopy";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Copy (Ctrl+C)";
                        string description = "Copy selected files using Copy to Clipboard.";
                        // This text is used only for the drop-down half's tooltip. The main half
                        // keeps the shorter description.
                        string descriptionMenu = "Copy selected files, region or text using Copy to Clipboard.";

                        // The key is "ClipCopy", but Label is the literal "Copy". The caption is
                        // therefore not tied to the key, unlike most items in this class.
                        var item = new SplitButtonData
                        {
                            Label = "Copy",
                            LargeImage = new Uri(_uriBase + "Images/Copy_32x32.png"),
                            SmallImage = new Uri(_uriBase + "Images/Copy_16x16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Copy,
                            KeyTip = "C",
                        };
                        // DropDownButtonData is a sub-object that SplitButtonData already
                        // provides, so it is configured after the initializer. These writes happen
                        // before the store below, so no caller ever sees a split button whose
                        // drop-down half is still unconfigured.
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        // Key tip "P" belongs to the drop-down half; the main half keeps "C". The
                        // two halves need distinct tips to be reachable separately by keyboard.
                        item.DropDownButtonData.KeyTip = "P";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }

            }
        }

        /// <summary>
        /// Menu entry "File(s)" for copying files. It is stored under "Copy File" and bound to
        /// bd.CopyFilesCommand, which is read from the current bd at first access only.
        /// </summary>
        public static ControlData ClipCopyFile
        {
            get
            {
                lock (_lockObject)
                {
                    // The key contains a space. Keys are plain strings and only need to be
                    // distinct; "Copy File" does not collide with "Copy" or "ClipCopy".
                    string key = "Copy File";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Copy selected file(s) using Copy to Clipboard.";

                        var item = new SplitMenuItemData()
                        {
                            Label = "File(s)",
                            SmallImage = new Uri(_uriBase + "Images/CopyFile_16.png"),
                            ToolTipTitle = "Copy File(s)",
                            ToolTipDescription = description,
                            Command = bd.CopyFilesCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry "Page(s)" bound to bd.CopyPagesCommand. It reuses the CopyFile_16 image, so
        /// file and page entries look the same apart from their labels.
        /// </summary>
        public static ControlData ClipCopyPage
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Copy Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Copy selected page(s) using Copy to Clipboard.";

                        var item = new SplitMenuItemData()
                        {
                            Label = "Page(s)",
                            SmallImage = new Uri(_uriBase + "Images/CopyFile_16.png"),
                            ToolTipTitle = "Copy Page(s)",
                            ToolTipDescription = description,
                            Command = bd.CopyPagesCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry "Region" bound to bd.CopyRegionCommand, with its own CopyRegion_16 image and
        /// a tooltip title that differs from the label.
        /// </summary>
        public static ControlData ClipCopyRegion
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Copy Region";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Copy selected region using Copy to Clipboard.";

                        var item = new SplitMenuItemData()
                        {
                            Label = "Region",
                            SmallImage = new Uri(_uriBase + "Images/CopyRegion_16.png"),
                            ToolTipTitle = "Copy Region",
                            ToolTipDescription = description,
                            Command = bd.CopyRegionCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry "Text" bound to bd.CopyTextCommand. Its key "Copy Text" stays distinct from
        /// the search toggle's key "Text", so the two items never collide in the cache.
        /// </summary>
        public static ControlData ClipCopyText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Copy Text";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Copy selected text using Copy to Clipboard.";

                        var item = new SplitMenuItemData()
                        {
                            Label = "Text",
                            SmallImage = new Uri(_uriBase + "Images/CopyText_16.png"),
                            ToolTipTitle = "Copy Text",
                            ToolTipDescription = description,
                            Command = bd.CopyTextCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Group header labelled "Undo", stored under its own key so that it stays apart from the
        /// Undo button.
        /// </summary>
        public static ControlData Oops
        {
            // Header text "Undo" is passed to the constructor while the key stays "Oops". Its key
            // tip "Z" is the same letter as the Undo button's.
            get
            {
                lock (_lockObject)
                {
                    String key = "Oops";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        // The header text is a literal here, not the key. Renaming the key "Oops"
                        // therefore leaves the visible group header unchanged.
                        var item = new GroupData("Undo")
                        {
                            SmallImage = new Uri(_uriBase + "Images/Undo_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Undo_32.png"),                            
                            KeyTip = "Z"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Undo button bound to ApplicationCommands.Undo (built-in gesture Ctrl+Z, as the title
        /// states). Label = key, so "Undo" is both the cache key and the caption.
        /// </summary>
        public static ControlData Undo
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Undo";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Undo (Ctrl+Z)";
                        string description = "Undo all changes to current file.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/undo_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/undo_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Undo,
                            KeyTip = "Z"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Redo button bound to ApplicationCommands.Redo. Its title carries no shortcut text, and
        /// its key tip is "D".
        /// </summary>
        public static ControlData Redo
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Redo";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Redo";
                        string description = "Redo changes after an Undo operation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/redo_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/redo_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Redo,
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Search group header. Key and header are both "Search", passed to the GroupData
        /// constructor, with key tip "S".
        /// </summary>
        public static ControlData SearchGroup
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Search";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/Search_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Search_32.png"),                            
                            KeyTip = "S"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
        
        /// <summary>
        /// Combo box for saved searches. It has no Label; only the tooltip shows "Search
        /// Favorites". Its key has a space, so it does not clash with SearchFavoritesAdd's key
        /// "SearchFavorites".
        /// </summary>
        public static ControlData SearchFavorites
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Search Favorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Saved shortcuts to commonly used searches.";

                        // ComboBoxData receives only tooltip text and a key tip. Its item list is
                        // not set here.
                        ComboBoxData item = new ComboBoxData
                        {
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "X",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for matching on folder paths. No image and no Command are set, so the item holds
        /// only a caption, tooltip and key tip "O". Key "Folder" is distinct from "Folder &amp;
        /// Favorites" and "Folder Favorites".
        /// </summary>
        public static ControlData SearchFolder
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Folder";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Match on folder path as well as filename.";

                        // Toggle items without a Command still record their checked state in the
                        // control. Reading that state is left to whatever binds this item.
                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "O"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for including subfolders. It has no image or Command, and Label, title and key
        /// are all "Subs".
        /// </summary>
        public static ControlData SearchSubs
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Subs";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Search all subfolders of the current folder.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "S"
                        };
                        _dataCollection[key] = item;
                    }

                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for regular-expression matching. Caption, title and key are all "RegEx", with key
        /// tip "R".
        /// </summary>
        public static ControlData SearchRegEx
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "RegEx";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Use regular expressions to do advanced pattern matching searches.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "R",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle whose tooltip says search runs automatically on newly selected folders. It has no
        /// Command; caption and key are "Auto".
        /// </summary>
        public static ControlData SearchAuto
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Auto";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Automatically perform search on new folders when selected.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "A",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for searching text inside PDF files. Its key "Text" is taken only here; the
        /// annotation text button uses "AnnoText" and the copy entry uses "Copy Text", so each has
        /// its own cache entry.
        /// </summary>
        public static ControlData SearchText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Text";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Search the text in PDF files and highlight matches.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "T",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Search button built as a ToggleButtonData bound to ApplicationCommands.Find (built-in
        /// gesture Ctrl+F). It has only a small image and no label.
        /// </summary>
        public static ControlData Find
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Find";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Execute Search.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Search_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "Q",
                            Command = ApplicationCommands.Find
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Clear-search toggle bound to bd.ClearSearchCommand. Title = key, so the tooltip title
        /// reads "ClearSearch" with no space. It reuses the Undo_16 image.
        /// </summary>
        public static ControlData ClearSearch
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "ClearSearch";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Clear the search results.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Undo_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "W",
                            Command = bd.ClearSearchCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle that adds the current search to favorites via bd.AddToSearchFavoritesCommand. Its
        /// tooltip title is the key "SearchFavorites", and it has an Add_16 image but no label.
        /// </summary>
        public static ControlData SearchFavoritesAdd
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "SearchFavorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Add current search to favorites.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Add_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "Y",
                            Command = bd.AddToSearchFavoritesCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle that removes the current search favorite via bd.RemoveSearchFavoritesCommand.
        /// Tooltip title is the key "SearchFavoritesRemove", and key tip is "J".
        /// </summary>
        public static ControlData SearchFavoritesRemove
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "SearchFavoritesRemove";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Remove the current item from the search favorites.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Remove_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "J",
                            Command = bd.RemoveSearchFavoritesCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Highlight control stored under "Highlight Results". SearchHighlightMenu builds a second
        /// item under "Highlight" with the same images, description and bd.SearchHighlightCommand,
        /// so the two are separate objects that run one command.
        /// </summary>
        public static ControlData SearchHighlight
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Highlight Results";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Highlight all matching text search results in selected file(s).";

                        // SplitMenuItemData contains button and dropdown members
                        SplitButtonData item = new SplitMenuItemData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/PDF Highlight_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/PDF Highlight_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,                         
                            KeyTip = "H",
                            Command = bd.SearchHighlightCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Highlight menu entry with caption and key "Highlight". It carries both image sizes and
        /// key tip "H", the same tip as SearchHighlight.
        /// </summary>
        public static ControlData SearchHighlightMenu
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Highlight";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Highlight all matching text search results in selected file(s).";

                        // SplitMenuItemData contains button and dropdown members
                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/PDF Highlight_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/PDF Highlight_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,
                            KeyTip = "H",
                            Command = bd.SearchHighlightCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Redaction menu entry bound to bd.SearchRedactCommand. It reuses the PDF Highlight
        /// images, so only the label "Redact" and key tip "I" tell it apart from the highlight
        /// entry.
        /// </summary>
        public static ControlData SearchRedactMenu
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Redact";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Draw a black box (redaction) over matching text search results in selected file(s).";

                        // SplitMenuItemData contains button and dropdown members
                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/PDF Highlight_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/PDF Highlight_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,
                            KeyTip = "I",
                            Command = bd.SearchRedactCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Object Filter Controls
        public static ControlData ModeGroup
        {
            // Mode group header. The key "Mode" goes to the constructor and is also assigned to
            // Label, and the group gets only a 32-pixel image.
            get
            {
                lock (_lockObject)
                {
                    String key = "Mode";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/EditMode_32.png"),
                            Label = key,                            
                            KeyTip = "M"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
     
        /// <summary>
        /// Toggle for selecting odd-numbered pages or files. It has no caption or Command; only its
        /// image, tooltip (title "Select Odd") and key tip "O" are set.
        /// </summary>
        public static ControlData SelectOdd
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Select Odd";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select odd numbered pages or files (1, 3, 5, etc.).";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/SelectOdd_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "O",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for even-numbered pages or files, built the same way as SelectOdd with key tip
        /// "E".
        /// </summary>
        public static ControlData SelectEven
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Select Even";
                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select even numbered pages or files (2, 4, 6, etc.).";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/SelectEven_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "E",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for selecting all pages or files, with no Command and key tip "A". Its key
        /// "Select All" has a space, so it does not meet any other entry.
        /// </summary>
        public static ControlData SelectAll
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Select All";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select all pages or files.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/SelectAll_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "A",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle labelled "Files" for working on every page of the selected files. The tooltip
        /// mentions TAB, but no key binding is set here. Its key "Files" differs from "File(s)"
        /// used by EMailFiles.
        /// </summary>
        public static ControlData QCFiles
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Files";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Operations will be performed on every page in all selected files. (TAB)";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/EditFile_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "F",                            
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle labelled "Pages" for working on selected pages of the current file. Its key
        /// "Pages" is distinct from "Page" (PageNumber) and "Page(s)" (EMailPages).
        /// </summary>
        public static ControlData QCPages
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Operations will be performed on selected pages in current file. (TAB)";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/EditPage_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "P",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        //Scan Controls
        public static ControlData ScanningGroup
        {
            // Scanning group header. The key goes to the constructor and to Label, with both image
            // sizes and key tip "S".
            get
            {
                lock (_lockObject)
                {
                    String key = "Scanning";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/Scan_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Scan_32.png"),
                            Label = key,
                            KeyTip = "S"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Scan button bound to bd.ScanNewCommand. The title is built from the key: "Scan New" + "
        /// (Ctrl+N)" gives "Scan New (Ctrl+N)". The same command object is also held by Scan and
        /// ScanMultiPage.
        /// </summary>
        public static ControlData ScanNew
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Scan New";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        // Changing the key changes this title too, because the title is derived
                        // from it rather than written out.
                        string title = key + " (Ctrl+N)";
                        string description = "Scan a new document.";

                        ButtonData item = new ButtonData
                        {
                            Label = "Scan New",
                            SmallImage = new Uri(_uriBase + "Images/ScanNew_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/ScanNew_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "S",
                            Command = bd.ScanNewCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rescan button bound to bd.RescanCommand. The title is derived the same way: "Rescan" + "
        /// (Ctrl+E)" gives "Rescan (Ctrl+E)".
        /// </summary>
        public static ControlData Rescan
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rescan";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key + " (Ctrl+E)";
                        string description = "Replace the current page with a new scanned image.";

                        ButtonData item = new ButtonData
                        {
                            Label = "Rescan",
                            SmallImage = new Uri(_uriBase + "Images/ReScan_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/ReScan_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "E",
                            Command = bd.RescanCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Scan split button. The main half runs bd.ScanNewCommand with only a large image and key
        /// tip "N". The drop-down half reuses the same title with its own description and key tip
        /// "O".
        /// </summary>
        public static ControlData Scan
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Scan";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        // The literal matches the title that ScanNew computes from its key.
                        // Changing one does not update the other.
                        string title = "Scan New (Ctrl+N)";
                        string description = "Scan a new document.";
                        string descriptionMenu = "Scan a new document options.";

                        var item = new SplitButtonData
                        {
                            Label = "Scan New",
                            LargeImage = new Uri(_uriBase + "Images/ScanNew_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "N",
                            Command = bd.ScanNewCommand
                        };
                        // Drop-down settings go on the SplitButtonData's own sub-object before the
                        // item is stored, so the first caller already sees both halves configured.
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        item.DropDownButtonData.KeyTip = "O";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry for choosing a scanner, bound to bd.ScanSelectCommand. It has no description,
        /// so its tooltip shows only the title "Select Scanner".
        /// </summary>
        public static ControlData ScanSelectScanner
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Select Scanner";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        var item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ScanSelectScanner_16.png"),                            
                            ToolTipTitle = title,
                            Command = bd.ScanSelectCommand
                        };

                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry that runs bd.ScanNewCommand, the same command object as ScanNew and Scan,
        /// under its own key and caption.
        /// </summary>
        public static ControlData ScanMultiPage
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Scan to Multi-Page File";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        var item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ScanMultiPage_16.png"),                            
                            ToolTipTitle = title,
                            Command = bd.ScanNewCommand
                        };

                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry for inserting scanned pages, bound to bd.ScanInsertCommand. Key, caption and
        /// title are all "Insert Scanned Pages".
        /// </summary>
        public static ControlData ScanInsertPages
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Insert Scanned Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        var item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ScanInsertPages_16.png"),                            
                            ToolTipTitle = title,
                            Command = bd.ScanInsertCommand
                        };

                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry for appending scanned pages, bound to bd.ScanAppendCommand. It reuses the
        /// ScanInsertPages_16 image, so only the caption separates it visually from the insert
        /// entry.
        /// </summary>
        public static ControlData ScanAppendPages
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Append Scanned Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        var item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ScanInsertPages_16.png"),                            
                            ToolTipTitle = title,
                            Command = bd.ScanAppendCommand
                        };

                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Transformation Controls
        public static ControlData CleanUpGroup
        {
            // Image clean-up group header. The key "Image Clean-Up" goes to the constructor, with
            // only a 32-pixel Despeckle image and key tip "C".
            get
            {
                lock (_lockObject)
                {
                    String key = "Image Clean-Up";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/Despeckle_32.png"),                            
                            KeyTip = "C"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rotate-right button bound to bd.RotateRightCommand. The title adds the shortcut text
        /// "(Ctrl+R)" to the caption, and the key tip is "R".
        /// </summary>
        public static ControlData RotateRight
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rotate Right";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Rotate Right (Ctrl+R)";
                        string description = "Rotates the selected images 90 degrees clockwise.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/RotateRight_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/RotateRight_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "R",
                            Command = bd.RotateRightCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rotate-180 button bound to bd.Rotate180Command. Key, caption and title all read "Rotate
        /// 180", and key tip is "U".
        /// </summary>
        public static ControlData Rotate180
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rotate 180";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Rotate 180";
                        string description = "Flips the selected images 180 degrees.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Rotate180_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Rotate180_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "U",
                            Command = bd.Rotate180Command
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rotate-left button bound to bd.RotateLeftCommand, with shortcut text "(Ctrl+L)" in the
        /// title and key tip "L".
        /// </summary>
        public static ControlData RotateLeft
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rotate Left";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Rotate Left (Ctrl+L)";
                        string description = "Rotates the selected images 90 degrees counter-clockwise.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/RotateLeft_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/RotateLeft_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.RotateLeftCommand,
                            KeyTip = "L"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Deskew button bound to bd.DeskewCommand. Both image slots point at the same Deskew.png
        /// file, so the same bitmap is used at both sizes.
        /// </summary>
        public static ControlData Deskew
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Deskew";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Deskew (Ctrl+K)";
                        string description = "Straightens the page automatically, fixing pages that were crooked when scanned.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Deskew.png"),
                            LargeImage = new Uri(_uriBase + "Images/Deskew.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "K",
                            Command = bd.DeskewCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Hole-punch button bound to bd.HolePunchRemoveCommand. The caption is the key "Hole
        /// Punch", while the tooltip title is the longer "Remove Hole Punches".
        /// </summary>
        public static ControlData HolePunchRemove
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Hole Punch";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Remove Hole Punches";
                        string description = "Remove black circles from top or side of page caused by hole punches.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/HolePunchRemoval_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/HolePunchRemoval_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "H",
                            Command = bd.HolePunchRemoveCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
        /// <summary>
        /// Despeckle button bound to bd.DespeckleCommand, with "(Ctrl+P)" written into its title
        /// and key tip "P".
        /// </summary>
        public static ControlData Despeckle
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Despeckle";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Despeckle (Ctrl+P)";
                        string description = "Removes shaded backrounds, stray pixels and other noise.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Despeckle_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Despeckle_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "P",
                            Command = bd.DespeckleCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Border-removal button bound to bd.BlackBorderCommand. Its key "Remove Border" supplies
        /// the caption and title, while the property name and image file say BlackBorder.
        /// </summary>
        public static ControlData BlackBorder
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Remove Border";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Removes black borders around the edges of scanned pages.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/BlackBorder_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/BlackBorder_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "B",
                            Command = bd.BlackBorderCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Invert button bound to bd.InvertCommand. The caption is "Invert", while the title reads
        /// "Invert Colors".
        /// </summary>
        public static ControlData Invert
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Invert";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Invert Colors";
                        string description = "Swap black and white colors in image to correct negative images.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Invert_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Invert_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "I",
                            Command = bd.InvertCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Delete button bound to ApplicationCommands.Delete (built-in gesture Del, as the title
        /// shows). It uses the DeleteBlack images.
        /// </summary>
        public static ControlData Delete
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Delete";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Delete (DEL)";
                        string description = "Deletes the selected files or pages.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/DeleteBlack_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/DeleteBlack_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Delete,
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Split button that deletes files via bd.DeleteFilesCommand. Unlike ClipCopy or Convert,
        /// its DropDownButtonData is left as the SplitButtonData constructor leaves it.
        /// </summary>
        public static ControlData DeleteFiles
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Delete Files";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Deletes the selected files.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/DeleteBlack_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/DeleteBlack_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,
                            Command = bd.DeleteFilesCommand,
                            KeyTip = "F"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Split button that deletes pages via bd.DeletePagesCommand, built like DeleteFiles with
        /// key tip "P".
        /// </summary>
        public static ControlData DeletePages
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Delete Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Deletes the selected pages.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/DeleteBlack_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/DeleteBlack_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,
                            Command = bd.DeletePagesCommand,
                            KeyTip = "P"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Split button that deletes selected annotations via bd.DeleteAnnotationCommand, with key
        /// tip "N".
        /// </summary>
        public static ControlData DeleteAnnotations
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Delete Annotations";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Deletes the selected annotations.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/DeleteBlack_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/DeleteBlack_32.png"),
                            ToolTipTitle = key,
                            ToolTipDescription = description,
                            Command = bd.DeleteAnnotationCommand,
                            KeyTip = "N"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Split button that deletes every annotation on the page via
        /// bd.DeleteAllAnnotationsCommand. It sets a title variable equal to the key, which the
        /// other delete items write as ToolTipTitle = key directly.
        /// </summary>
        public static ControlData DeleteAllAnnotations
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Delete All Annotations";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Deletes all annotations on the page.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/DeleteBlack_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/DeleteBlack_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.DeleteAllAnnotationsCommand,
                            KeyTip = "A"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        //File/Page Operation Controls
        public static ControlData Crop
        {
            // Crop button bound to bd.CropCommand, with both image sizes and key tip "C".
            get
            {
                lock (_lockObject)
                {
                    String key = "Crop";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Reduce the image to the selected area, discarding anything outside the selection.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Crop_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Crop_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "C",
                            Command = bd.CropCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Merge button bound to bd.MergeCommand. Both image slots use Merge_32.png, so the small
        /// slot also gets the 32-pixel file.
        /// </summary>
        public static ControlData Merge
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Merge";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Appends all pages from the selected files to the first selected file.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Merge_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/Merge_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "M",
                            Command = bd.MergeCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Barcode button bound to bd.BarcodeCommand. The tooltip says files are renamed from
        /// barcode values; that work lies with the command, not with this item.
        /// </summary>
        public static ControlData Barcode
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Barcode";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Reads barcodes in selected files and renames them using the barcode value.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Barcode_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Barcode_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "B",
                            Command = bd.BarcodeCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Export button bound to bd.ExportCommand, with images ExportToPDF_16x16 and _32x32 and
        /// key tip "X".
        /// </summary>
        public static ControlData Export
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Export";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Export selected pages/files to a new PDF or TIFF file.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/ExportToPDF_16x16.png"),
                            LargeImage = new Uri(_uriBase + "Images/ExportToPDF_32x32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "X",
                            Command = bd.ExportCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// OCR button bound to bd.OCRCommand. It shares the Text_16 and Text_32 images with
        /// AnnotationText.
        /// </summary>
        public static ControlData OCR
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "OCR";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Convert selected pages/files to text using Optical Character Recognition.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Text_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Text_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "O",
                            Command = bd.OCRCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Split split-button with no Command on its main half, so pressing that half triggers
        /// nothing through this data. The drop-down half gets the menu description and key tip "P".
        /// </summary>
        public static ControlData SplitPDF
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Split";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Split multipage file.";
                        string descriptionMenu = "Split multipage files automatically.";

                        // The small image is SplitPDF100PagesMax_16.png and the large one
                        // PDF_Split_32.png, so the two sizes are different pictures.
                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/SplitPDF100PagesMax_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/PDF_Split_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "S",
                        };
                        //add dropdown button data
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        item.DropDownButtonData.KeyTip = "P";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.SplitSingleCommand. Its key "Single Pages" is also its caption
        /// and tooltip title.
        /// </summary>
        public static ControlData SplitPDFSinglePages
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Single Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Split file into single page files.";

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/SplitPDFSinglePages_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.SplitSingleCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.Split100Command. The number appears only in the key "100 Pages
        /// Max" and the description text; the command decides the real page count.
        /// </summary>
        public static ControlData SplitPDF100PagesMax
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "100 Pages Max";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Split file every 100 pages.";                        

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/SplitPDF100PagesMax_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.Split100Command,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.SplitSelectionCommand. Its key "Selection" is used as caption and
        /// tooltip title.
        /// </summary>
        public static ControlData SplitPDFSelection
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Selection";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Split file using selected pages as first page of each new file.";

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/SplitPDF100PagesMax_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.SplitSelectionCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.SplitCustomCommand. The description says "every X pages"; the
        /// value of X is not held here.
        /// </summary>
        public static ControlData SplitPDFCustom
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Custom";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Split file every X pages.";

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/SplitPDFCustom_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.SplitCustomCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Convert split button. The main half runs bd.ConvertCommand; the drop-down half gets its
        /// own description and key tip "R".
        /// </summary>
        public static ControlData Convert
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Convert";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Convert files to specified format, replacing the original.";
                        string descriptionMenu = "Convert files to specified format using common page type presets.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Convert_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Convert_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "C",
                            Command = bd.ConvertCommand
                        };

                        // dropdown button data
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        item.DropDownButtonData.KeyTip = "R";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertPDFCommand, with no description. The short key "PDF" is
        /// unique among the keys used here.
        /// </summary>
        public static ControlData ConvertPDF
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "PDF";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ConvertPDF_16.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertPDFCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertPDFTextCommand, with key and caption "Searchable PDF".
        /// </summary>
        public static ControlData ConvertPDFText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Searchable PDF";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ConvertPDFText_16.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertPDFTextCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.FixPDFCommand, with key and caption "Fix PDF" and the FixPDF_16
        /// image.
        /// </summary>
        public static ControlData FixPDF
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Fix PDF";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/FixPDF_16.png"),
                            ToolTipTitle = title,
                            Command = bd.FixPDFCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertTIFFCommand, with key and caption "TIFF".
        /// </summary>
        public static ControlData ConvertTIFF
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "TIFF";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ConvertTIFF_16.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertTIFFCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertTIFFBWCommand. Both image slots use ColorToGray_32.png,
        /// the same file ConvertToBW and PropertyViewGroup use.
        /// </summary>
        public static ControlData ConvertTIFFBW
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Black & White TIFF";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ColorToGray_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/ColorToGray_32.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertTIFFBWCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertTIFFTextCommand, with key and caption "TIFF with Text".
        /// </summary>
        public static ControlData ConvertTIFFText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "TIFF with Text";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ConvertTIFFText_16.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertTIFFTextCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.ConvertTextCommand. The key "Text (Keep Original)" keeps it apart
        /// from the plain "Text" key of SearchText.
        /// </summary>
        public static ControlData ConvertText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Text (Keep Original)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/ConvertText_16.png"),
                            ToolTipTitle = title,
                            Command = bd.ConvertTextCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Action Controls
        public static ControlData SendGroup
        {
            // Send group header, built with the key "Send" and the EMail images, with key tip "S".
            get
            {
                lock (_lockObject)
                {
                    String key = "Send";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/EMail_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/EMail_32.png"),                            
                            KeyTip = "S"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// EMail split button whose main half runs bd.EMailCommand. The drop-down half gets a
        /// description that also mentions pages, plus key tip "L".
        /// </summary>
        public static ControlData EMail
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "EMail";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Creates a new email message and attaches selected files to it. MAPI-compatible email client required.";
                        string descriptionMenu = "Creates a new email message and attaches selected files or pages to it";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/EMail_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/EMail_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "M",
                            Command = bd.EMailCommand
                        };
                        // Both halves share the title "EMail"; only the descriptions and key tips
                        // differ.
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        item.DropDownButtonData.KeyTip = "L";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry "File(s)" bound to bd.EMailCommand, the same command as the EMail button's
        /// main half. The key "File(s)" is taken here, so ClipCopyFile, whose caption is also
        /// "File(s)", uses the key "Copy File" instead.
        /// </summary>
        public static ControlData EMailFiles
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "File(s)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/EMailFiles_16.png"),
                            ToolTipTitle = title,
                            Command = bd.EMailCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry "Page(s)" bound to bd.EMailPagesCommand. Its key is "Page(s)"; ClipCopyPage
        /// shows the same caption under the key "Copy Page".
        /// </summary>
        public static ControlData EMailPages
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Page(s)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/EMailPages_16.png"),
                            ToolTipTitle = title,
                            Command = bd.EMailPagesCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Print item built as ApplicationMenuItemData like AppMenuPrint, but with both 16- and
        /// 32-pixel images. It is stored under its own key "PrintButton" and runs
        /// ApplicationCommands.Print.
        /// </summary>
        public static ControlData PrintButton
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "PrintButton";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string description = "Print selected files or pages";
                        ApplicationMenuItemData item = new ApplicationMenuItemData
                        {
                            Label = "Print",
                            SmallImage = new Uri(_uriBase + "Images/Print_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Print_32.png"),
                            ToolTipTitle = "Print Selected",
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Print,
                            KeyTip = "P"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Choose Pages Group
        public static ControlData PropertyGroup
        {
            // Header for the property-based selection group, built with key "Property Select", the
            // FindBlank_32 image and key tip "P".
            get
            {
                lock (_lockObject)
                {
                    String key = "Property Select";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/FindBlank_32.png"),                          
                            KeyTip = "P"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        /// <summary>
        /// Button bound to bd.ClearSelectionCommand. Its images are Delete_16x16 and Delete_32x32,
        /// not the DeleteBlack set the delete buttons use.
        /// </summary>
        public static ControlData ClearSelection
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Clear Selection";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Uncheck all auto-selection options and deselect all files and pages.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Delete_16x16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Delete_32x32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "T",
                            Command = bd.ClearSelectionCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for selecting items with the same DPI as the current image. It has no image or
        /// Command; key, caption and title are "Same Resolution".
        /// </summary>
        public static ControlData SelectSameResolution
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Same Resolution";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select files/pages with the same resolution (DPI) as the current image.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "S",
                    
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for selecting items with a different DPI, built like SelectSameResolution with
        /// key tip "D".
        /// </summary>
        public static ControlData SelectDiffResolution
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Different Resolution";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select files/pages with a different resolution (DPI) from the current image.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                        
                            KeyTip = "D",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for selecting items with the same bits per pixel, with key tip "L" and no
        /// Command.
        /// </summary>
        public static ControlData SelectSameColor
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Same Color";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select files/pages with the same color setting (Bits Per Pixel) as the current image.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                        
                            KeyTip = "L",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Toggle for selecting items with a different bits per pixel, with key tip "K" and no
        /// Command.
        /// </summary>
        public static ControlData SelectDiffColor
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Different Color";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Select files/pages with a different color setting (Bits Per Pixel) from the current image.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                        
                            KeyTip = "K",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //View Group
        public static ControlData PropertyViewGroup
        {
            // Header for the image-properties group, built with key "Image Properties", the
            // ColorToGray_32 image and key tip "S".
            get
            {
                lock (_lockObject)
                {
                    String key = "Image Properties";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/ColorToGray_32.png"),
                            KeyTip = "S",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
      
        /// <summary>
        /// Text box labelled "X DPI" with a tooltip on horizontal resolution. No value is held by
        /// this item; only caption, tooltip and key tip "X" are set.
        /// </summary>
        public static ControlData PageResolutionX
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "X DPI";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Horizonal resolution of the current page in dots per inch. For PDF and Office files this is the display resolution, for images it is the file resolution.";
                        
                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "X"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Y DPI", the vertical counterpart of PageResolutionX, with key tip
        /// "Y".
        /// </summary>
        public static ControlData PageResolutionY
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Y DPI";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Vertical resolution of the current page in dots per inch. For PDF and Office files this is the display resolution, for images it is the file resolution.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "Y",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Width (px)". The unit is part of the key, which keeps it apart from
        /// PageWidth's "Width (in)".
        /// </summary>
        public static ControlData PixelWidth
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Width (px)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Width of the image in pixels.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "W",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Height (px)", paired with PageHeight's "Height (in)" under a separate
        /// key.
        /// </summary>
        public static ControlData PixelHeight
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Height (px)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Height of the image in pixels.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "H",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Width (in)" with key tip "I", holding only caption and tooltip.
        /// </summary>
        public static ControlData PageWidth
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Width (in)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Width of the image in inches.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = "I",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Height (in)" with key tip "U".
        /// </summary>
        public static ControlData PageHeight
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Height (in)";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Height of the image in inches.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = "U",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Color Depth" for bits per pixel, with key tip "D".
        /// </summary>
        public static ControlData ColorBitsPerPixel
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Color Depth";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Image color depth (bits per pixel)";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            
                            KeyTip = "D",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Compression" with key tip "N".
        /// </summary>
        public static ControlData Compression
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Compression";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Image compression type.";

                        TextBoxData item = new TextBoxData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "N",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.DetectBlankCommand. Both image slots use FindBlank_32.png, the same
        /// image as the PropertyGroup header.
        /// </summary>
        public static ControlData DetectBlank
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Blank Pages";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Automatically detect blank pages in current file or folder.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/FindBlank_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/FindBlank_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "B",
                            Command = bd.DetectBlankCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.DetectAnnoCommand. It reuses the PDF Highlight images and has the key
        /// "Pages With Annotations".
        /// </summary>
        public static ControlData DetectAnno
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Pages With Annotations";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Automatically detect pages that have annotations, highlights and other mark-ups.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/PDF Highlight_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/PDF Highlight_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                        
                            KeyTip = "A",
                            Command = bd.DetectAnnoCommand,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Resample Group
        public static ControlData ResampleGroup
        {
            // Resample group header, built with key "Resample", both image sizes and key tip "R".
            get
            {
                lock (_lockObject)
                {
                    String key = "Resample";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/Resample_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Resample_32.png"),                           
                            KeyTip = "R"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.ConvertBWCommand. The key "Convert to B&amp;W" contains an ampersand;
        /// as a C# string it is stored as written, with no escaping.
        /// </summary>
        public static ControlData ConvertToBW
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Convert to B&W";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Convert the selected files/pages to Black & White images (binarize).";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/ColorToGray_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/ColorToGray_32.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                          
                            KeyTip = "G",
                            Command = bd.ConvertBWCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
            
        /// <summary>
        /// Resample split button whose main half runs bd.ResampleDPICommand. Its description refers
        /// to the current X and Y DPI settings, and the drop-down half gets key tip "P".
        /// </summary>
        public static ControlData ResampleDPI
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Resample DPI";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Resample selected files/pages using current X and Y resolution (DPI) setting.";
                        string descriptionMenu = "Resample using common resolution presets.";

                        var item = new SplitButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Resample_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/Resample_32.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "R",
                            Command = bd.ResampleDPICommand
                        };

                        //Add dropdown button data
                        item.DropDownButtonData.ToolTipTitle = title;
                        item.DropDownButtonData.ToolTipDescription = descriptionMenu;
                        item.DropDownButtonData.KeyTip = "P";
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.Resample300Command. The 300 appears only in the key and caption;
        /// the command holds the actual target.
        /// </summary>
        public static ControlData Resample300
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Resample to 300dpi";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Resample300_16.png"),
                           
                            ToolTipTitle = title,
                            
                            Command = bd.Resample300Command,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Menu entry bound to bd.Resample200Command, built like Resample300.
        /// </summary>
        public static ControlData Resample200
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Resample to 200dpi";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;

                        SplitMenuItemData item = new SplitMenuItemData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Resample200_16.png"),
                           
                            ToolTipTitle = title,
                            
                            Command = bd.Resample200Command,
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        //Generic Controls
        public static ControlData FolderGroup
        {
            // Header for the folder group, built with key "Folder & Favorites", the Folder_32
            // image and key tip "D".
            get
            {
                lock (_lockObject)
                {
                    String key = "Folder & Favorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/Folder_32.png"),                            
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Slider labelled "Folder Thumbnail Size". KeyTip is set to an empty string rather than
        /// left unset, and no range or value is stored in this item.
        /// </summary>
        public static ControlData FolderThumbSize
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Folder Thumbnail Size";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Slide to adjust size of folder thumbnails.";

                        SliderData item = new SliderData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = ""
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Refresh button bound to bd.RefreshCommand, with key tip "H".
        /// </summary>
        public static ControlData Refresh
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Refresh";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Reload folder images and subfolders.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,                            
                            LargeImage = new Uri(_uriBase + "Images/Refresh_32.png"),
                            SmallImage = new Uri(_uriBase + "Images/Refresh_16.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "H",
                            Command = bd.RefreshCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Combo box for folder favorites. Like SearchFavorites, it has no Label, only a tooltip
        /// and key tip "X".
        /// </summary>
        public static ControlData FolderFavorites
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Folder Favorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Saved shortcuts to commonly used folders.";

                        ComboBoxData item = new ComboBoxData
                        {
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "X",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }      
     
        /// <summary>
        /// Button with only an Add_16 image and no caption, bound to bd.AddToFavoritesCommand.
        /// </summary>
        public static ControlData AddToFavorites
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Add To Favorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Add current folder to favorites.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Add_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "V",
                            Command = bd.AddToFavoritesCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button with only a Remove_16 image, bound to bd.RemoveFavoritesCommand, with key tip
        /// "D".
        /// </summary>
        public static ControlData RemoveFromFavorites
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Remove From Favorites";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Remove current folder from favorites.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Remove_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            
                            KeyTip = "D",
                            Command = bd.RemoveFavoritesCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Back button bound to the built-in NavigationCommands.BrowseBack routed command. Its
        /// tooltip title is the key "BrowseBack" with no space.
        /// </summary>
        public static ControlData BrowseBack
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "BrowseBack";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Go back to the previous folder in your history.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Back_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "B",
                            Command = NavigationCommands.BrowseBack
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
        /// <summary>
        /// Forward button bound to NavigationCommands.BrowseForward, built the same way as
        /// BrowseBack with key tip "U".
        /// </summary>
        public static ControlData BrowseForward
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "BrowseForward";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Go forward to the next folder in your history.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Forward_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "U",
                            Command = NavigationCommands.BrowseForward
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Document group header, built with key "Document", the New images and key tip "D".
        /// </summary>
        public static ControlData DocumentGroup
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Document";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/New_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/New_32.png"),
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
       
        /// <summary>
        /// Previous-page button bound to bd.PageBackCommand. The page buttons use digit key tips:
        /// First "1", Previous "2", Next "3", Last "4".
        /// </summary>
        public static ControlData PageBack
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Previous Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Display Previous Page";
                        string description = "Move back to the previous page in the current document.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/PageBack_16.png"),                          
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "2",
                            Command = bd.PageBackCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
        /// <summary>
        /// Next-page button bound to bd.PageNextCommand, with key tip "3".
        /// </summary>
        public static ControlData PageNext
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Next Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Display Next Page";
                        string description = "Move forward to the next page in the current document.";
                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/PageNext_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "3",
                            Command = bd.PageNextCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// First-page button bound to bd.PageFirstCommand, with key tip "1".
        /// </summary>
        public static ControlData PageFirst
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "First Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Display First Page";
                        string description = "Move to the first page in the current document.";


                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/PageFirst_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "1",
                            Command = bd.PageFirstCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Last-page button bound to bd.PageLastCommand, with key tip "4".
        /// </summary>
        public static ControlData PageLast
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Last Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Display Last Page";
                        string description = "Move to the last page in the current document.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/PageLast_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "4",
                            Command = bd.PageLastCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box labelled "Page" for entering a page number. The tooltip asks for a valid
        /// number, but no check or range is held in this item.
        /// </summary>
        public static ControlData PageNumber
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Page";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Jump to Page Number";
                        string description = "Enter a valid page number to display that page.";

                        TextBoxData item = new TextBoxData
                        {
                            
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = "G",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        //Common Display controls
        public static ControlData RestoreLayout
        {
            // Restore-layout button bound to bd.RestoreLayoutCommand. It has no caption, only a
            // Frames_16 image and tooltip.
            get
            {
                lock (_lockObject)
                {
                    String key = "Restore Layout";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Restore the default window layout.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/Frames_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "R",
                            Command = bd.RestoreLayoutCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Zoom-out button bound to bd.ZoomOutCommand. The zoom buttons carry digit key tips 5 to
        /// 9: In "5", Out "6", Fit "7", Width "8", Full "9".
        /// </summary>
        public static ControlData ZoomOut
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Zoom Out";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Zoom Out on the currently displayed page.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/ZoomOut_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "6",
                            Command = bd.ZoomOutCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Zoom-in button bound to bd.ZoomInCommand, with key tip "5".
        /// </summary>
        public static ControlData ZoomIn
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Zoom In";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Zoom In on the currently displayed page.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/ZoomIn_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "5",
                            Command = bd.ZoomInCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.ZoomFitCommand. The key "Zoom Fit" differs from the tooltip title
        /// "Fit to Window".
        /// </summary>
        public static ControlData ZoomFit
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Zoom Fit";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Fit to Window";
                        string description = "Adjust zoom to fit whole page in window.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/ZoomFit_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            KeyTip = "7",
                            Command = bd.ZoomFitCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.ZoomWidthCommand, titled "Fit to Width", with key tip "8".
        /// </summary>
        public static ControlData ZoomWidth
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Zoom Width";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Fit to Width";
                        string description = "Adjust zoom to fit page width to window.";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/ZoomWidth_16.png"),                            
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "8",
                            Command = bd.ZoomWidthCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Button bound to bd.ZoomFullCommand, titled "Actual Size", with key tip "9".
        /// </summary>
        public static ControlData ZoomFull
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Zoom Full";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Actual Size";
                        string description = "Show the full size image (no zoom).";

                        ButtonData item = new ButtonData
                        {
                            SmallImage = new Uri(_uriBase + "Images/ZoomFull_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "9",
                            Command = bd.ZoomFullCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Slider labelled "Page Thumbnail Size", built like FolderThumbSize with an empty key tip.
        /// </summary>
        public static ControlData PageThumbSize
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Page Thumbnail Size";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Slide to adjust size of page thumbnails.";

                        SliderData item = new SliderData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = ""
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        //Annotations
        public static ControlData AnnoSaveGroup
        {
            // Header for the annotation save group, built with key "Save & Delete", the Save_32
            // image and key tip "D".
            get
            {
                lock (_lockObject)
                {
                    String key = "Save & Delete";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/Save_32.png"),                           
                            KeyTip = "D"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
        
        /// <summary>
        /// Annotations group header. It uses the Hot Spot images, which the HotSpot button also
        /// derives from its own key.
        /// </summary>
        public static ControlData AnnotationGroup
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Annotations";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            SmallImage = new Uri(_uriBase + "Images/Hot Spot_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Hot Spot_32.png"),
                            KeyTip = "H"
                        };
                        _dataCollection[key] = item; 
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Save button bound to ApplicationCommands.Save (built-in gesture Ctrl+S). Both image
        /// slots use Save_32.png.
        /// </summary>
        public static ControlData Save
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Save";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Save changes to current file.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/Save_32.png"),
                            LargeImage = new Uri(_uriBase + "Images/Save_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = ApplicationCommands.Save,
                            KeyTip = "S"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Burn button bound to bd.BurnAnnotationsCommand, with burn_16 and burn_32 images in lower
        /// case.
        /// </summary>
        public static ControlData Burn
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Burn";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Burn annotations into image, making them permanent.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/burn_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/burn_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = bd.BurnAnnotationsCommand,
                            KeyTip = "B"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Show/Hide toggle. Its caption "Show/Hide" is shorter than its key, and Command is set
        /// explicitly to null, so the item holds no command.
        /// </summary>
        public static ControlData ShowAnnotations
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Show/Hide Annotations";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Show or hide annotation display.";

                        ToggleButtonData item = new ToggleButtonData
                        {
                            Label = "Show/Hide",
                            SmallImage = new Uri(_uriBase + "Images/ShowHide_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/ShowHide_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            Command = null,
                            KeyTip = "H"
                        };
                        _dataCollection[key] = item;

                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Annotation button whose key drives everything else. For "Callout" the description
        /// becomes "Create a Callout annotation." and the images become "Images/Callout_16.png" and
        /// "Images/Callout_32.png". Renaming the key also renames caption, tooltip and both image
        /// paths.
        /// </summary>
        public static ControlData Callout
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Callout";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        // The article "a" is fixed in the code, so the key must read well after
                        // it. Ellipse and Embedded Image use "an" instead.
                        string description = "Create a " + key + " annotation.";
                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                          
                            KeyTip = "C",
                            Command = bd.CalloutCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Ellipse annotation button bound to bd.EllipseCommand. It is built from the key exactly
        /// like Callout, giving "Create an Ellipse annotation." and Ellipse_16 and Ellipse_32
        /// images.
        /// </summary>
        public static ControlData Ellipse
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Ellipse";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create an " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "E",
                            Command = bd.EllipseCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Embedded-image annotation button bound to bd.EmbeddedImageCommand. The key contains a
        /// space, so the path becomes "Images/Embedded Image_16.png", and the resource name must
        /// match that spacing.
        /// </summary>
        public static ControlData EmbeddedImage
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Embedded Image";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create an " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                      
                            KeyTip = "I",
                            Command = bd.EmbeddedImageCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Freehand annotation button bound to bd.FreehandCommand, with key tip "H"; its caption,
        /// tooltip and images come from the key.
        /// </summary>
        public static ControlData Freehand
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Freehand";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "H",
                            Command = bd.FreehandCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Hot-spot annotation button with no Command. Caption, tooltip and the "Hot Spot_16" and
        /// "Hot Spot_32" paths all come from its key.
        /// </summary>
        public static ControlData HotSpot
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Hot Spot";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = "H",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Hot-spot freehand button, also without a Command. Its key "Hot Spot Freehand" yields the
        /// paths "Images/Hot Spot Freehand_16.png" and "_32.png".
        /// </summary>
        public static ControlData HotSpotFreehand
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Hot Spot Freehand";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                         
                            KeyTip = "O",
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Line annotation button bound to bd.LineCommand. Its key "Line" is distinct from "Lines"
        /// and "Line Color", so each keeps its own cache entry.
        /// </summary>
        public static ControlData Line
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Line";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            
                            KeyTip = "L",
                            Command = bd.LineCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Multi-line annotation button bound to bd.LinesCommand, with key tip "N" and images
        /// Lines_16 and Lines_32.
        /// </summary>
        public static ControlData Lines
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Lines";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,                           
                            KeyTip = "N",
                            Command = bd.LinesCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Polygon annotation button bound to bd.PolygonCommand, with key tip "G".
        /// </summary>
        public static ControlData Polygon
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Polygon";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "G",
                            Command = bd.PolygonCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rectangle annotation button bound to bd.RectangleCommand, with key tip "R".
        /// </summary>
        public static ControlData Rectangle
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rectangle";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "R",
                            Command = bd.RectangleCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Referenced-image annotation button bound to bd.ReferencedImageCommand. The key's space
        /// carries into "Images/Referenced Image_16.png".
        /// </summary>
        public static ControlData ReferencedImage
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Referenced Image";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "M",
                            Command = bd.ReferencedImageCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Rubber-stamp annotation button bound to bd.RubberStampCommand. Its key "Rubber Stamp"
        /// builds the caption, the description and the "Rubber Stamp_16" and "_32" paths.
        /// </summary>
        public static ControlData RubberStamp
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "Rubber Stamp";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "U",
                            Command = bd.RubberStampCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text annotation button bound to bd.TextCommand. The caption is the literal "Text" and
        /// the images are fixed Text_16 and Text_32 files, but the tooltip still uses the key. That
        /// gives title "AnnoText" and description "Create a AnnoText annotation.".
        /// </summary>
        public static ControlData AnnotationText
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "AnnoText";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = "Text",
                            SmallImage = new Uri(_uriBase + "Images/Text_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/Text_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "T",
                            Command = bd.TextCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// PDF line annotation button bound to bd.PDFLineCommand. Its key "PDF Line" gives the
        /// caption and the "PDF Line_16" and "_32" images.
        /// </summary>
        public static ControlData PDFLine
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "PDF Line";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "J",
                            Command = bd.PDFLineCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Markup annotation button stored under "PDF Highlight" and bound to bd.PDFMarkupCommand.
        /// The key-derived image paths equal the PDF Highlight files used by SearchHighlight and
        /// DetectAnno.
        /// </summary>
        public static ControlData PDFMarkup
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "PDF Highlight";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Create a " + key + " annotation.";

                        ButtonData item = new ButtonData
                        {
                            Label = key,
                            SmallImage = new Uri(_uriBase + "Images/" + key + "_16.png"),
                            LargeImage = new Uri(_uriBase + "Images/" + key + "_32.png"),
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            KeyTip = "H",
                            Command = bd.PDFMarkupCommand
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        //Color Group
        public static ControlData ColorGroup
        {
            // Colors group header, built with key "Colors", the Colors_32 image and key tip "C".
            get
            {
                lock (_lockObject)
                {
                    String key = "Colors";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/Colors_32.png"),                            
                            KeyTip = "C"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
            
        /// <summary>
        /// Color picker labelled "Line Color" with key tip "O". No color value is set in this item.
        /// </summary>
        public static ControlData LineColor
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Line Color";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Annotation outline color.";
                     
                        ColorPickerData item = new ColorPickerData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            
                            KeyTip = "O"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Color picker labelled "Fill Color" with key tip "K", built like LineColor.
        /// </summary>
        public static ControlData FillColor
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Fill Color";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Annotation fill color.";

                        ColorPickerData item = new ColorPickerData
                        {
                            Label = key,
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                           
                            KeyTip = "K"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Text box with an empty Label, so only its tooltip names it "Font Size". The key "Font
        /// Size" is still used for caching.
        /// </summary>
        public static ControlData FontSize
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Font Size";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = key;
                        string description = "Annotation text font size.";
                      
                        TextBoxData item = new TextBoxData
                        {
                            Label = "",
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                          
                            KeyTip = "F"
                        };

                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }     
     
        /// <summary>
        /// Mouse Action group header, built with the Mouse_32 image and key tip "M".
        /// </summary>
        public static ControlData MouseGroup
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "Mouse Action";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        var item = new GroupData(key)
                        {
                            LargeImage = new Uri(_uriBase + "Images/Mouse_32.png"),                           
                            KeyTip = "M"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }

        }

        /// <summary>
        /// Default mouse-mode radio button with caption "None", stored under "MouseNone" and
        /// carrying no Command.
        /// </summary>
        public static ControlData MouseNone
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "MouseNone";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "None" ;
                        string description = "Default. Use to select and edit annotations.";

                        // The four mouse options share GroupName "Mouse", so checking one clears
                        // the others.
                        RadioButtonData item = new RadioButtonData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Pointer_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            GroupName = "Mouse",
                            
                            KeyTip = "N"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Zoom mouse-mode radio button in group "Mouse", with key tip "Z" and the Zoom_16 image.
        /// </summary>
        public static ControlData MouseZoom
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "MouseZoom";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Zoom";
                        string description = "Automatically zoom in to selected region. Right-click zooms out.";

                        RadioButtonData item = new RadioButtonData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Zoom_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,
                            GroupName = "Mouse",                           
                            KeyTip = "Z"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }
      
        /// <summary>
        /// Select mouse-mode radio button in group "Mouse", with key tip "L".
        /// </summary>
        public static ControlData MouseSelect
        {
            get
            {
                lock (_lockObject)
                {
                    String key = "MouseSelect";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Select";
                        string description = "Click and drag selects a sub-region of the displayed image.";
                        RadioButtonData item = new RadioButtonData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Select_16.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            GroupName = "Mouse",
                            KeyTip = "L"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }

        /// <summary>
        /// Pan mouse-mode radio button in group "Mouse". Its image file is named Pan_16BW.png, a
        /// different pattern from the other mouse images.
        /// </summary>
        public static ControlData MousePan
        {
            get
            {
                lock (_lockObject)
                {
                    string key = "MousePan";

                    if (!_dataCollection.ContainsKey(key))
                    {
                        string title = "Pan";
                        string description = "Click and drag scrolls the image.";

                        RadioButtonData item = new RadioButtonData
                        {
                            Label = title,
                            SmallImage = new Uri(_uriBase + "Images/Pan_16BW.png"),                           
                            ToolTipTitle = title,
                            ToolTipDescription = description,                            
                            GroupName = "Mouse",
                            KeyTip = "K"
                        };
                        _dataCollection[key] = item;
                    }
                    return _dataCollection[key];
                }
            }
        }


        /// <summary>
        /// Empty handler: calling it does nothing and returns at once.
        /// </summary>
        private static void DefaultExecuted()
        {

        }

        /// <summary>
        /// Reports true on every call, with no conditions checked.
        /// </summary>
        private static bool DefaultCanExecute()
        {
            return true;
        }
    }
}
