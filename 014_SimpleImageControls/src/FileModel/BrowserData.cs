/*
 * Keeps the browser's view state and wires an image browser's commands: printing, saving,
 * deleting, renaming, e-mailing, copying, pasting, help and exit. The thumbnail views, image
 * viewer and annotation viewer arrive through public fields and SetImageEditor. Commands read the
 * current selection from those views and from _DisplayFile, and report through StatusMessage or
 * HandleErr. _CutNotCopy is shared across calls: copy commands set it, and pasting reads it to
 * choose between moving and copying. SetImageEditor must run before DelayedRun, because it
 * supplies the dispatcher that DelayedRun posts to.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Threading;

using Atalasoft.Annotate.Wpf;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Wpf;
using Atalasoft.Imaging.WinControls;
using Atalasoft.Imaging.ImageProcessing;
using Atalasoft.Annotate;
using Atalasoft.Annotate.Pdf;

using Simple.FileFunctions;
using Simple.FileEditor;
using Simple.ImageEdit;
using Simple.OCREdit;
using Simple.ScanControls.TWAIN;
using Simple.ControlLibrary;

namespace Simple.ImageControls.FileModel
{
	/// <summary>What changed in the file list when a process finished.</summary>
	public enum FileListUpdateType { None, Files, Pages }

	public partial class BrowserData : INotifyPropertyChanged
    {
		#region Interface Implementation

		/// <summary>
		/// Raised by NotifyPropertyChanged and, in the EnableAllFeatures setter, through the Notify
		/// helper with a property expression.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;


        /// <summary>
        /// Raises PropertyChanged with the given property name only when at least one handler is
        /// attached; with no subscribers the call does nothing.
        /// </summary>
        private void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
		}

		#endregion


		#region "Variables"

		//Internal Private Variables
		private
			string _ExtensionFilter = "*.png;*.tif;*.tiff;*.jpg;*.jpeg;*.pcx;*.psd;*.tga;*.wbmp;*.wmf;*.emf;*.pcd;*.gif;*.pdf"
				 , _PrintFile = string.Empty
				 , _UndoFile = string.Empty
				 , _UndoRestoreFile = string.Empty
				 , _RedoFile = string.Empty;
		private
			bool _UndoEnabled = true;

		private
			int _renderResolution = 96
				, _saveResolution = 300;


		//Internal Properties
		private
			string _PageWidth = "0"
				 , _PageHeight = "0"
				 , _PageCompression = string.Empty;

		//measures how long a background process runs, for the status summary
		private
			Stopwatch processStopwatch = new Stopwatch();
		private
			string _fileBeingProcessed = string.Empty;
		private
			bool _SelectionButtonEnabled = true;

		/// <summary>
		/// _lastThumbIndex starts at -1, which is below any valid item index.
		/// </summary>
		private
			int _ProgressMax = 100,
			//caching for folder files
			_lastThumbIndex = -1;
		#endregion


		#region "Public Functions"

	#region Constructor

		/// <summary>
		/// The commands dereference ataThumbPage and ataThumbFolder without a null check
		/// (CopyCommand, PrintCommand), so both views must be assigned before those commands run.
		/// </summary>
		public Atalasoft.Imaging.WinControls.ThumbnailView ataThumbPage;
		public Atalasoft.Imaging.WinControls.FolderThumbnailView ataThumbFolder;
		public Atalasoft.Annotate.Wpf.AtalaAnnotationViewer ataAnno;
		public Atalasoft.Imaging.Wpf.AtalaImageViewer ataViewer;
		public FileList ataFiles;

		/// <summary>
		/// Backing flags for PreLoadFolder and PreLoadPage; setting them before the views exist
		/// only stores the flag.
		/// </summary>
		private
			bool _PreLoadFolder, _PreLoadPage;
		/// <summary>
		/// Rebuilt by the ExtensionFilter setter by splitting the filter on ';'.
		/// </summary>
		private
			string[] _ExtensionList;
		public
			FileFramePair[] SelectedPages;

		/// <summary>
		/// Also names the help file: HelpCommand looks for "&lt;AppName&gt; Help.chm" beside the
		/// executing assembly.
		/// </summary>
		public
			string AppName = Simple.FileFunctions.Reg32.GetOEMName("SimpleView");
		/// <summary>
		/// Created on first use by the annoEdit and imgOCR getters; Exit disposes the OCR editor
		/// only when it was created.
		/// </summary>
		private
			Simple.ImageEdit.AnnoEditor _annoEdit;
		private
			Simple.OCREdit.OCREditor _imgOCR;
		public
			ImageEditor imgEdit;
		public
			RibbonMenu Menu;
		public
			FolderBrowser FolderTree;
		/// <summary>
		/// Holds the timer from the latest DelayedRun call; each call replaces the reference.
		/// </summary>
		private
			Timer DelayTimer;

		//Constructor
		public
			BrowserData()
		{
			// All four lists start empty and exist before any binding reads them.
			CurrentFileList = new ObservableCollection<string>();
			CurrentFileList.Clear();

			FolderHistory = new ObservableCollection<string>();
			FolderHistory.Clear();

			FolderFavorites = new ObservableCollection<string>();
			FolderFavorites.Clear();

			SearchFavorites = new ObservableCollection<string>();
			SearchFavorites.Clear();

			// Set through the property rather than the field, so any property logic for progress
			// runs at startup.
			ProcessProgress = 0;

            //set last so tree timers set
            this.ExtensionFilter = _ExtensionFilter;
		}
	#endregion

	#region Single Properties

		/// <summary>
		/// Filled from the selection tool's bounds in ataAnno_SelectionChanged, with each double
		/// truncated to int.
		/// </summary>
		public int SelWidth, SelHeight, SelX, SelY;
		/// <summary>
		/// Set once a drawn selection has been handled and cleared on mouse up, so repeated
		/// SelectionChanged events within one drag are processed only once.
		/// </summary>
		private
			bool _lastSelHandled = false;

		/// <summary>
		/// true switches the folder view to CacheAll and false to CacheVisibleItems; the view
		/// changes only if ataThumbFolder is already assigned.
		/// </summary>
		public
			bool PreLoadFolder
		{
			get { return _PreLoadFolder; }
			set
			{
				_PreLoadFolder = value;
				if (ataThumbFolder != null)
				{
					if (value)
						ataThumbFolder.LoadMethod = ThumbLoadMethod.CacheAll;
					else
						ataThumbFolder.LoadMethod = ThumbLoadMethod.CacheVisibleItems;
				}
			}
		}
		/// <summary>
		/// Same rule as PreLoadFolder, applied to the page thumbnail view.
		/// </summary>
		public
			bool PreLoadPage
		{
			get { return _PreLoadPage; }
			set
			{
				_PreLoadPage = value;
				if (ataThumbPage != null)
				{
					if (value)
						ataThumbPage.LoadMethod = ThumbLoadMethod.CacheAll;
					else
						ataThumbPage.LoadMethod = ThumbLoadMethod.CacheVisibleItems;
				}
			}
		}

		/// <summary>
		/// Reads false while no Menu is assigned; the setter then drops the value but still raises
		/// the change notification.
		/// </summary>
		public
			bool EnableAllFeatures
		{
			get { return (Menu != null) && Menu.EnableAllFeatures; }
			set
			{
				if (Menu != null)
					Menu.EnableAllFeatures = value;
				PropertyChanged.Notify(() => EnableAllFeatures);
			}
		}

		/// <summary>
		/// Receives the ToPage value chosen in the print dialog.
		/// </summary>
		private int _PrintMax;
		/// <summary>
		/// True after a cut. CopyFiles sets it from its cut argument and CopyCommand resets it to
		/// false. PastePages and PasteFolder read it to move rather than copy, and CopyPages reads
		/// it for its message.
		/// </summary>
		private
			bool _CutNotCopy;

		/// <summary>
		/// pagesSelected and pageData are filled by CopyPages. PastePages pastes only while the
		/// clipboard still holds this exact pageData object, and sets it back to null afterwards.
		/// </summary>
		public FileEditor.PageSelection pagesSelected;
		private DataObject pageData;

		private int _PageResolutionX, _PageResolutionY, _ColorBitsPerPixel, _PixelWidth, _PixelHeight;
		private
			Timer StatusTimer;
		private
			string[] _filesToProcess = null;

		/// <summary>
		/// Exit reads the ProcessingInBackground flag to warn before closing during background
		/// work.
		/// </summary>
		private
			bool _ProcessingInBackground = false, _CancelClicked;
		private
			int _ProcessProgress;

		/// <summary>
		/// Taken from the annotation viewer in SetImageEditor; DelayedRun posts its work through
		/// it, so it must be set first.
		/// </summary>
		public
			System.Windows.Threading.Dispatcher ProgressDispatcher;

		private
			string _StatusMessage;
		private
			string _StatusFile;

		private
			bool _SearchName, _SearchRegEx, _SearchAuto, _SearchText;
		private
			bool _newSearch = true;
		private
			string _SearchTerm = string.Empty;
		private
			int[] _SelectedThumbs;
		public
			int HistPos;
		public
			bool DisableUpdate = false
			   , FolderLoading = false;
		private
			bool _NativePDFPage;
		private
			bool _SearchPath = true;
		private
			bool _SearchSubs = true;
		/// <summary>
		/// Normalises a filter and pushes it to the folder view when that view exists.
		/// </summary>
		public
			string ExtensionFilter
		{
			get { return _ExtensionFilter; }
			set {
				  // A comma list is lowercased and each comma becomes ";*.", with "*." added at
				  // the front if missing. Example: "PNG,Tif" becomes "png;*.tif" and then
				  // "*.png;*.tif". A value without commas is stored exactly as given, case
				  // included.
				  if (value.Contains(","))
                  {
                      _ExtensionFilter = value.ToLower().Replace(",", ";*.");
                      if (!_ExtensionFilter.StartsWith("*."))
                          _ExtensionFilter = "*." + _ExtensionFilter;
                  }
                  else
                      _ExtensionFilter = value;
				  // With the default filter this yields 14 patterns, from "*.png" to "*.pdf".
				  _ExtensionList = _ExtensionFilter.Split(';');
				  if (ataThumbFolder != null)
					  ataThumbFolder.ExtensionFilter = _ExtensionFilter;
			    }
		}
		private string _DisplayFolder = string.Empty
					 , _DisplayFile = string.Empty;

		private FileTypes.DocFileTypes _DisplayFileType = FileTypes.DocFileTypes.Unknown;

		private
			string _tempFile = "";
		
		/// <summary>
		/// _PageNumber is 1-based; the PDF text lookup subtracts one to get a zero-based page
		/// index.
		/// </summary>
		private int _FileNumber
				  , _PageNumber = 1
				  , _PageCount = 1;

		/// <summary>
		/// Choose the target of page or file operations. PrintCommand prints whole files when
		/// _OpOnFiles is set, and DeleteCommand deletes pages when OpOnPages is set.
		/// </summary>
		private
			bool  _OpOnFiles
				, _OpOnPages = true
				, _PageOrderChanged;
		/// <summary>
		/// _AutoFixPDF starts from the saved application setting.
		/// </summary>
		private
			bool _AutoFixDialog
				, _AutoFixPDF = Simple.ImageControls.Properties.Settings.Default.AutoFixPDF;
		private
			bool  _SelectEvenChecked
				, _SelectOddChecked
				, _SelectAllChecked
				, _SelectSameResolutionChecked
				, _SelectDiffResolutionChecked
				, _SelectSameColorChecked
				, _SelectDiffColorChecked;

		private
			int _ThumbSizeFolder = 200
			  , _ThumbSizePage = 200;

		/// <summary>
		/// EMailPagesCommand writes its temporary export into this folder.
		/// </summary>
		private
			string _tempFolderPath = Folders.TempFolderPath("Sample Vendor");
		private
			TWAINScan _twain;
		/// <summary>
		/// While true, DeleteCommandEnabled refuses deletion before checking anything else.
		/// </summary>
		private
			bool _scanning = false;


	#endregion

	#region Class Events

		public delegate void StartEventHandler();
		public event StartEventHandler StartEvent;

		/// <summary>
		/// Reports the final status text and whether files, pages or nothing in the list changed.
		/// </summary>
		public delegate void FinishEventHandler(String StatusMessage, FileListUpdateType Change);
		public event FinishEventHandler FinishEvent;

		public delegate void FileListUpdatedHandler();
		public event FileListUpdatedHandler FileListUpdated;

		public delegate void SelectionRectDrawnHandler();
		/// <summary>
		/// ataAnno_SelectionChanged does nothing unless this event has a subscriber.
		/// </summary>
		public event SelectionRectDrawnHandler SelectionRectDrawn;

		public delegate void OCRClickHandler(string ClickText);
		/// <summary>
		/// Invoked directly in OCR click mode with the full text found, so a handler must be
		/// attached whenever OCRClickMode is on.
		/// </summary>
		public event OCRClickHandler OCRClickDone;

		public delegate void FileChangedHandler(string FilePath);
		public event FileChangedHandler FileChanged;

		public delegate void PageChangedHandler(int PageNumber);
		public event PageChangedHandler PageChanged;


	#endregion

	#region Annotation Settings

		private
			bool _ShowAnnotations = true;
		private
			bool _AnnotationPrompt = true;
		private
			bool _OCRClickMode = false;
		private
			bool _OCRClickAppend = false;
		private
			string _OCRClickResult = string.Empty;
		private
			bool _MouseZoom = false
				, _MousePan = false
				, _MouseSelect = false
				, _MouseNone = true;
		private
			double _PageZoom = 1d;
		private
			bool _DoubleProcess = false;
		private
			bool _mirroredTextEditing = false;
		private
			bool _rotatedTextEditing = false;
		/// <summary>
		/// Together with _PageOrderChanged, this decides whether SaveCommandEnabled allows saving.
		/// </summary>
		private
			bool _annotationChanged = false;
		private PdfMarkupType _PdfMarkup;
		private
			bool _AutoBurnAnnotations;
		public
			bool AutoSaveAnnotations;
		private
			bool _DoubleDelete;

		private
			string _RubberStampText = "RECEIVED";

		private
			Dictionary<string, Color> _colors = new Dictionary<string, Color>();
		/// <summary>
		/// Defaults only; SetImageEditor replaces both colours and the font size with the saved
		/// annotation settings.
		/// </summary>
		private
			Color _LineColor = Colors.Black
				, _FillColor = Colors.Yellow;

		/// <summary>
		/// FromRgb makes the result fully opaque, so any alpha in the source colour is dropped.
		/// </summary>
		private
			Color GetColor(System.Drawing.Color fromColor)
		{
			return Color.FromRgb(fromColor.R, fromColor.G, fromColor.B);
		}
		/// <summary>
		/// Unlike GetColor, this keeps the alpha channel.
		/// </summary>
		private
			System.Drawing.Color GetDrawingColor(Color fromColor)
		{
			return System.Drawing.Color.FromArgb(fromColor.A, fromColor.R, fromColor.G, fromColor.B);
		}

		private
			int _FontSize = 24;
		/// <summary>
		/// Created on first access from the viewer fields as they are at that moment, with
		/// HandleErr as its error callback.
		/// </summary>
		public AnnoEditor annoEdit
		{
			get {
					if (_annoEdit == null)
						_annoEdit = new AnnoEditor(ataAnno, ataThumbPage, ataThumbFolder, this.HandleErr);
					return _annoEdit;
				}
		}

		/// <summary>The PDF repairs run through the same file client as the annotation editor.</summary>
		private FileClient pdfEdit
		{
			get { return annoEdit; }
		}

		/// <summary>
		/// Created on first access; Exit disposes it only if this getter already ran.
		/// </summary>
		public Simple.OCREdit.OCREditor imgOCR
		{
			get {
					if (_imgOCR == null)
						 _imgOCR = new OCREditor();
					return _imgOCR;
				}
		}
		/// <summary>
		/// Copies references to annotation viewers
		/// </summary>
		public void SetImageEditor(Atalasoft.Annotate.Wpf.AtalaAnnotationViewer ataUIEditor)
		{
			// The whole setup is guarded: on a null editor or a settings failure, the remaining
			// steps are skipped silently and earlier assignments stay.
			try
			{
				ataAnno = ataUIEditor;
				ataViewer = ataUIEditor.ImageViewer;
				ProgressDispatcher = this.ataAnno.Dispatcher;
				FillColor = GetColor(Simple.ImageControls.Properties.Settings.Default.AnnotationFillColor);
				LineColor = GetColor(Simple.ImageControls.Properties.Settings.Default.AnnotationLineColor);
				FontSize = Simple.ImageControls.Properties.Settings.Default.AnnotationFontSize;
			}
			catch
			{
				//do nothing just keep going
			}
		}

		/// <summary>
		/// Uses "Unexpected Error" when no title is given. A message box appears only when warn is
		/// true, but the message always goes to StatusMessage.
		/// </summary>
		public void HandleErr(Exception ex, bool warn = false, string title="")
		{
			if (string.IsNullOrEmpty(title)) title = "Unexpected Error";
			if (warn)
				Dialogs.MsgBox(ex.Message, title, true);
			StatusMessage = ex.Message;
		}

		/// <summary>
		/// Period -1 makes a one-shot timer. Its callback runs on a pool thread, so BeginInvoke
		/// hands FunctionToRun to the UI dispatcher after DelayMS milliseconds.
		/// </summary>
		public void DelayedRun(Action FunctionToRun, int DelayMS)
		{
			this.DelayTimer = new Timer((object obj) =>
			{
				this.ProgressDispatcher.BeginInvoke(FunctionToRun, null);
			}, null, DelayMS, -1);
		}

	#endregion
		/// <summary>
		/// Handles a finished selection rectangle. It stores the bounds and then routes the event.
		/// On a native PDF page in OCR mode, or when called with a null sender (from CopyText), it
		/// reads the PDF text under the rectangle. In OCR mode the text goes to OCRClickDone;
		/// otherwise it goes to the clipboard. In every other case SelectionRectDrawn is raised.
		/// </summary>
		public void ataAnno_SelectionChanged(object sender, Atalasoft.Imaging.Wpf.SelectionMouseToolChangedEventArgs e)
		{
			if (SelectionRectDrawn == null) return;
			
			if (!_lastSelHandled && SelectionDrawn())
			{
				_lastSelHandled = true;
				System.Windows.Rect rect = ataViewer.MouseTool.Bounds;
				SelX = (int)rect.X;
				SelY = (int)rect.Y;
				SelWidth = (int)rect.Width;
				SelHeight = (int)rect.Height;
				//OCR click and get text
				if (_NativePDFPage)
				{
					if (this.OCRClickMode || (sender == null))
					{
						// Bounds are passed with the image resolution, so the lookup can map
						// viewer coordinates onto the PDF page.
						string text = this.annoEdit.GetPDFTextRect(this._DisplayFile, _PageNumber-1, rect, ataViewer.Image.Resolution);
						if (text.Length > 0)
						{
							this.StatusMessage = text.Replace(Environment.NewLine, " ");
							// Status shows at most 35 characters, with newlines flattened to
							// spaces: a 50-character text shows its first 35, and a 10-character
							// text shows all of it.
							this.StatusMessage = this.StatusMessage.Substring(0, Math.Min(this.StatusMessage.Length, 35));
							if (OCRClickMode)
								OCRClickDone(text);
							else
							{
								//otherwise copy the text to the clipboard
								this.StatusMessage += " copied to clipboard";
								System.Windows.Clipboard.SetText(text);
							}
						}
						else
							SelectionRectDrawn();
					}
					else
						SelectionRectDrawn();
				}
				else
				{
					SelectionRectDrawn();
					//OCR click and get text
					if (this.OCRClickMode)
					{
                        // For image pages in OCR mode, a new selection tool wired back to this
                        // handler replaces the viewer's mouse tool once the selection is reported.
                        Atalasoft.Imaging.Wpf.SelectionMouseTool tool = new Atalasoft.Imaging.Wpf.SelectionMouseTool();
                        tool.SelectionChanged += ataAnno_SelectionChanged;
                        ataViewer.MouseTool = tool;
					}
				}
			}
		}

		/// <summary>
		/// Clears the handled-selection flag for the next drag. A plain click (no rectangle) in OCR
		/// mode triggers OCRClick at image coordinates only when the element under the mouse is the
		/// image viewer, passing whether Left Shift is held.
		/// </summary>
		public void ataAnno_MouseUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
		{
			_lastSelHandled = false;
			if (!this.SelectionDrawn())
				if (OCRClickMode)
					if (e.MouseDevice.DirectlyOver.GetType().ToString().Contains("AtalaImageViewer"))
					{
						Point point = AtaFunctions.GetImageCoordinates(e, ataAnno.ImageViewer);
						OCRClick((int)point.X, (int)point.Y, Keyboard.IsKeyDown(Key.LeftShift));
					}
		}
		/// <summary>
		/// Print selected pages/files in thumbnail view
		/// </summary>
		public void PrintCommand(object target, ExecutedRoutedEventArgs e)
		{
			try
			{
				string msg;
				if (_OpOnFiles)
					msg = "All pages in each selected file";
				else
					msg = "All selected pages in the current file";
				if (Dialogs.MsgBoxYesNo(msg + " will be printed. Continue?", "Print Documents"))
				{
					this.StatusMessage = "Loading Pages to Print";
					ThumbnailView thumb;
					// Prints from the folder view when working on files or when no page thumbnail
					// is selected; the same condition tells SelectedPagesToCollection to take
					// whole files.
					if (_OpOnFiles || ataThumbPage.SelectedItems.Count == 0)
						thumb = ataThumbFolder;
					else
						thumb = ataThumbPage;
					// The image collection and print document are disposed once Print returns or
					// the dialog is cancelled.
					using (ImageCollection ic = ThumbnailEdit.SelectedPagesToCollection(thumb, _OpOnFiles || ataThumbPage.SelectedItems.Count == 0))
					{
						using (ImagePrintDocument iprtDoc = new ImagePrintDocument(ic))
						{
							System.Windows.Forms.PrintDialog prtDialog = new System.Windows.Forms.PrintDialog();
							// Page ranges are disabled in the dialog, so the selection itself
							// decides what prints.
							prtDialog.AllowSomePages = false;
							this.StatusMessage = "";
							if (prtDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
							{
								iprtDoc.ScaleMode = PrintScaleMode.Flexible;
								_PrintMax = prtDialog.PrinterSettings.ToPage;
								iprtDoc.PrinterSettings = prtDialog.PrinterSettings;
								prtDialog.Document = iprtDoc;
								iprtDoc.Print();
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				HandleErr(ex, true);
			}
		}

	#region Command and State Definitions

		/// <summary>
		/// Save the currently displayed image only
		/// </summary>
		public void SaveCommand(object target, ExecutedRoutedEventArgs e)
		{
			// Both flags false limits the save to the image currently shown.
			Save(false, false);
		}

        /// <summary>
        /// Open the displayed file in the default application
        /// </summary>
        public void OpenCommand(object target = null, ExecutedRoutedEventArgs e = null)
        {
            OpenImageInDefaultApp(this._DisplayFile);
        }

		/// <summary>
		/// Prompts only when called as a command (target or e non-null): it warns during background
		/// processing and asks to save changes. A direct call with both null skips both prompts. It
		/// always tries to save favourites, close the scanner, dispose OCR and delete the undo and
		/// redo files.
		/// </summary>
		public void Exit(object target, ExecutedRoutedEventArgs e)
		{
			try
			{
				if ((target != null) || (e != null))
				{
		            if (ProcessingInBackground && !Dialogs.MsgBoxYesNo("Please wait for processing to complete before closing the program. Failing to do so could result in loss of files! Are you sure?", "Processing in Progress"))
						return;
					SavePrompt();
				}
				SaveFavorites();
				ScanClose();
				if (_imgOCR != null)
					imgOCR.Dispose();
				if (File.Exists(this._UndoFile))
					File.Delete(this._UndoFile);
				if (File.Exists(this._RedoFile))
					File.Delete(this._RedoFile);
				TempFile = "";
            }
            catch (Exception ex)
			{
				this.HandleErr(ex, true, "Viewer Shutdown");
			}
			// Shutdown runs even if cleanup threw, but not when the user declined the processing
			// warning above.
			if(Application.Current != null)
				Application.Current.Shutdown();
		}

		/// <summary>
		/// Show help file for current app
		/// </summary>
		public void HelpCommand(object target, ExecutedRoutedEventArgs e)
		{
			try
			{
				string help = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\\" + this.AppName + " Help.chm";
				if (File.Exists(help))
					System.Diagnostics.Process.Start(help);
			}
			catch (Exception ex)
			{
				HandleErr(ex, true, "Cannot Open Help File");
			}
		}

		/// <summary>
		/// Ensure save is grayed out before new image is loaded
		/// </summary>
		public void ImageDisplayCommandEnabled(object target, CanExecuteRoutedEventArgs e)
		{
			if (ImageDisplayed())
				e.CanExecute = true;
			else
				e.CanExecute = false;
		}
		/// <summary>
		/// Save command is enabled when anything has been modified
		/// </summary>
		public void SaveCommandEnabled(object target, CanExecuteRoutedEventArgs e)
		{
			// Enabled only while an image is displayed and either the annotations or the page
			// order changed.
			if (ImageDisplayed())
				if (_annotationChanged || _PageOrderChanged)
					e.CanExecute = true;
				else
					e.CanExecute = false;
			else
				e.CanExecute = false;
		}

		/// <summary>
		/// Delete command is enabled if something is loaded or output file to delete exists
		/// </summary>
		public void DeleteCommandEnabled(object target, CanExecuteRoutedEventArgs e)
		{
			if (_scanning)
			{
				e.CanExecute = false;
				return;
			}
			// Without a displayed image, deletion is still allowed if _DisplayFile exists on disk.
			if (ImageDisplayed())
				e.CanExecute = true;
			else
				if (File.Exists(_DisplayFile))
					e.CanExecute = true;
				else
					e.CanExecute = false;
		}

		/// <summary>
		/// Delete selected files or pages and handle updates to display
		/// </summary>
		public void DeleteCommand(object target = null, ExecutedRoutedEventArgs e = null)
		{
			// The first argument selects files (true) or pages (false), matching
			// DeleteFilesCommand and DeletePagesCommand.
			this.DeleteSelected(!this.OpOnPages, false, null);
		}

		/// <summary>
		/// Delete files command for button binding
		/// </summary>
		public ICommand DeleteFilesCommand
		{
			get
			{
				// Each read of the property builds a new SimpleCommand around the current state.
				return new SimpleCommand
				{
                    CanExecuteDelegate = x => { return this.FileOrPageSelected(1, true); },
					ExecuteDelegate = x => { this.DeleteSelected(true, false, null); }
				};
			}
		}

		/// <summary>
		/// Delete pages command for button binding
		/// </summary>
		public ICommand DeletePagesCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return this.FileOrPageSelected(1, false); },
					ExecuteDelegate = x => { this.DeleteSelected(false, false, null); }
				};
			}
		}

		/// <summary>
		/// Asks for a new name with a save dialog restricted to the same extension; e.g. extension
		/// "tif" gives the filter "TIF files|*.tif" and default ".tif". The image is cleared and
		/// DisplayFile blanked before Files.Move, then DisplayFile is pointed at the new path. Any
		/// exception, including cancel, is ignored.
		/// </summary>
		private
			void RenameFile()
		{
			try
			{
				string Ext = FileTypes.GetFileExtension(_DisplayFile);
				string SelFile = Dialogs.SaveDialog(_DisplayFile, Ext.ToUpper() + " files|*." + Ext, "." + Ext);
				if (!string.IsNullOrEmpty(SelFile) && (SelFile != _DisplayFile))
				{
					this.ClearImage(true, true);
					string fromPath = _DisplayFile;
					this.DisplayFile = "";
					Files.Move(fromPath, SelFile, true, false, false);
					this.DisplayFile = SelFile;
				}
			}
			catch
			{
				//ignore - user cancel
			}
		}

		public ICommand RenameCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return this.FileOrPageSelected(1, false); },
					ExecuteDelegate = x => { RenameFile(); }
				};
			}
		}

		public ICommand EMailCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return this.FileOrPageSelected(1, true); },
					ExecuteDelegate = x =>
					{
						try
						{
							string[] attach = ThumbnailEdit.GetSelectedFiles(this.ataThumbFolder);
							// With no folder selection, the displayed file is attached instead.
							if (attach.Length == 0)
								attach = new string[] {_DisplayFile};
							MAPIMail.EmailFies(attach, "", "See Attached Documents", "");
						}
						catch (Exception ex)
						{
							this.HandleErr(ex, true);
						}
					}
				};
			}
		}
		public ICommand EMailPagesCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return this.FileOrPageSelected(1, false); },
					ExecuteDelegate = x =>
					{
						try
						{
							// Selected pages are exported to a same-named file in the temp folder,
							// attached, and the file is deleted after the mail dialog closes.
							string filePath = _tempFolderPath + "\\" + Files.GetFileName(_DisplayFile);
							this.ExportSelectedPages(filePath, true, false, null);

							List<MailAttachment> attach = new List<MailAttachment>();
							attach.Add(new MailAttachment(filePath));
							MailMessage mailDlg = new MailMessage("See Attached Document","", attach, null);
							mailDlg.ShowDialog();
							File.Delete(filePath);
						}
						catch (Exception ex)
						{
							this.HandleErr(ex, true);
						}
					}
				};
			}
		}
		public ICommand ClearSelectionCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => {	return true; },
					ExecuteDelegate = x =>
					{
						this.ClearSelectButtons();
					}
				};
			}
		}

		/// <summary>
		/// Commands that are always enabled
		/// </summary>
		public void CommandAlwaysEnabled(object target, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		#endregion

	#region Copy and Paste
		/// <summary>
		/// Copy selected files into Clipboard
		/// </summary>
		/// <param name="path">Use page file copy if specified otherwise file selection</param>
		/// <param name="cut">True for cut (move)</param>
		public
			void CopyFiles(string path, bool cut = false)
		{
			// A non-empty path wins over the folder selection and is the only entry placed on the
			// clipboard. path must not be null; callers pass string.Empty for the selection case,
			// as CopyCommand does.
			try
			{
				if (((ataThumbFolder != null) && (ataThumbFolder.SelectedItems.Count > 0)) || !string.IsNullOrEmpty(path))
				{
					System.Collections.Specialized.StringCollection files = new System.Collections.Specialized.StringCollection();
					if (path.Length > 0)
						files.Add(path);
					else
						for (int i = 0; i < ataThumbFolder.SelectedItems.Count; i++)
							files.Add(ataThumbFolder.SelectedItems[i].FilePath);
					Clipboard.SetFileDropList(files);
					// Recorded for PasteFolder, which moves instead of copying when true.
					_CutNotCopy = cut;
					if (_CutNotCopy)
						StatusMessage = files.Count.ToString() + " files cut to Clipboard.";
					else
						StatusMessage = files.Count.ToString() + " files copied to Clipboard.";
				}
			}
			catch (Exception ex)
			{
				this.HandleErr(ex, true);
			}
		}

		/// <summary>
		/// Copy selected pages from a thumbnail view into the clipboard
		/// </summary>
		private void CopyPages()
		{
			try
			{
				if ((this.ataThumbPage != null) && (this.ataThumbPage.SelectedItems.Count > 0))
				{
					//have to use this for proper drag drop on thumbnailview
					this.pagesSelected = new PageSelection(ThumbnailEdit.GetSelectedPages(this.ataThumbPage));
					//clipboard for download on thumbnail drop
					this.pageData = new DataObject(System.Windows.DataFormats.GetDataFormat(typeof(PageSelection).FullName));
					this.pageData.SetData(typeof(PageSelection).FullName, this.pagesSelected);
					// false leaves the data object off the persistent clipboard, and PastePages
					// later checks Clipboard.IsCurrent against this same object.
					Clipboard.SetDataObject(this.pageData, false);
					if (_CutNotCopy)
						StatusMessage = pagesSelected.Items.Count.ToString() + " pages cut to Clipboard.";
					else
						StatusMessage = pagesSelected.Items.Count.ToString() + " pages copied to Clipboard.";
				}
			}
			catch
			{
				//do nothing - clipboard fail
			}
		}

		/// <summary>
		/// Paste pages/images from clipboard into open doc (from thumbnails)
		/// </summary>
		private void PastePages()
		{
			try
			{
				// Proceeds only when a file is open and the clipboard still holds the object
				// CopyPages placed there; clipboard errors are swallowed.
				if ((this.ataThumbPage != null) && !string.IsNullOrEmpty(_DisplayFile) && (Clipboard.IsCurrent(this.pageData)))
				{
					//add thumbnail selected pages to the document
					this.pageData = (DataObject)Clipboard.GetDataObject();
					if (this.pageData.GetDataPresent(typeof(PageSelection).FullName))
					{
						using (WaitCursor wc = new WaitCursor()) {
						    this.pagesSelected = this.pageData.GetData(typeof(PageSelection).FullName) as PageSelection;
							// Pages are appended into the displayed file, removed from their
							// source when the copy was a cut, and the view is reloaded.
							ExportSelectedPages(_DisplayFile, false, _CutNotCopy, this.pagesSelected);
							RefreshFile();
							this.pageData = null;
							this.StatusMessage = pagesSelected.Items.Count.ToString() + " pages pasted from Clipboard.";
						}
					}
				}
			}
			catch
			{
				//do nothing - clipboard fail
			}
		}

		/// <summary>
		/// Pastes clipboard files and folders into PasteFolder, moving them after a cut and copying
		/// otherwise.
		/// </summary>
		public void PasteFolder(string PasteFolder)
		{
			try
			{
                using (new WaitCursor())
                {
					if ((PasteFolder.Length > 0) && System.Windows.Clipboard.ContainsFileDropList())
					{
						System.Collections.Specialized.StringCollection files = Clipboard.GetFileDropList();
						foreach (string copyFrom in files)
						{
							if (Folders.IsFolder(copyFrom))
							{
								//no change, cut error, copy will go
								if (!(PasteFolder.TrimEnd('\\') + "\\").StartsWith(copyFrom.TrimEnd('\\') + "\\", StringComparison.OrdinalIgnoreCase))
								{
									DirectoryInfo dir = new DirectoryInfo(copyFrom);
									string dest = PasteFolder + "\\" + dir.Name;
									// An existing folder of the same name is reported and skipped;
									// folders are never merged.
									if (Directory.Exists(dest))
										Dialogs.MsgBox("Folder already exists!", "", false);
									else
									{
										if (_CutNotCopy)
											dir.MoveTo(dest);
										else
											Folders.FolderCopy(copyFrom, dest, true, false);
									}
								}
								else
									Dialogs.MsgBox("Cannot move folder to a subfolder of itself!", "", false);

							}
							else
							{
								FileInfo file = new FileInfo(copyFrom);
								string fileTo = PasteFolder + "\\" + file.Name;
								if (File.Exists(fileTo))
								{
									// Yes replaces (unless source and destination are the same
									// file), No pastes under a unique name built by
									// Files.UniqueFile, and Cancel (null) ends the whole paste.
									// After a cancel, the remaining entries are not processed, the
									// clipboard is kept and no status is set.
									bool? result = Dialogs.MsgBoxYesNoCancel("File exists! Replace " + file.Name + "?", "Replace Existing File?");
									if (result != null)
									{
										if (result == true)
										{
											if (file.FullName != fileTo)
											{
												if (_CutNotCopy)
												{
													// The old file is deleted first because
													// FileInfo.MoveTo fails when the destination exists.
													File.Delete(fileTo);
													file.MoveTo(fileTo);
												}
												else
													file.CopyTo(fileTo, true);
											}
											else
												this.StatusMessage = "Source file is the same as destination!";
										}
										else
										{
											if (_CutNotCopy)
												file.MoveTo(Files.UniqueFile(fileTo, 4, "-", false));
											else
												file.CopyTo(Files.UniqueFile(fileTo, 4, "-", false));
										}
									}
									else
										return;
								}
								else
								{
									if (_CutNotCopy)
										file.MoveTo(fileTo);
									else
										file.CopyTo(fileTo);
								}
							}
						}
						// After a cut the clipboard is emptied so the same items cannot be moved
						// twice. The status count includes entries that were skipped.
						if (_CutNotCopy)
							Clipboard.Clear();
						this.StatusMessage = files.Count.ToString() + " files pasted to " + PasteFolder;
					}
                }
			}
			catch (Exception ex)
			{
				this.HandleErr(ex, true);
			}
		}
	#endregion

	#region Command Processing

		/// <summary>
		/// Copy selected region into clipboard
		/// </summary>
		private void CopyRegion()
		{
			// Crops the current image to the selection bounds, truncated to whole pixels, and
			// copies the result to the clipboard for the foreground window.
			try
			{
				System.Windows.Rect rect = ataViewer.MouseTool.Bounds;
				Atalasoft.Imaging.ImageProcessing.CropCommand crop = new Atalasoft.Imaging.ImageProcessing.CropCommand(new System.Drawing.Rectangle((int)rect.X, (int)rect.Y, (int)rect.Width, (int)rect.Height));
				crop.Apply(ataViewer.Image).Image.CopyToClipboard(ApplicationInfo.GetForegroundWindow());
				this.StatusMessage = "Selected region copied to Clipboard.";
			}
			catch (Exception ex)
			{
				this.HandleErr(ex, true);
			}
		}
		/// <summary>
		/// Copy text under current rect
		/// </summary>
		private void CopyText()
		{
			if (this.SelectionDrawn())
			{
				// Reuses the selection handler; the null sender tells it to look up the text
				// even outside OCR click mode.
				ataAnno_SelectionChanged(null, null);
			}
		}
		/// <summary>
		/// Copy command handles both pages and annotations
		/// </summary>
		public void CopyCommand(object target = null, ExecutedRoutedEventArgs e = null)
		{
			// Resets the cut flag so a copy never inherits an earlier cut. The order of preference
			// is: a drawn region, then selected annotations, then selected pages when working on
			// pages, then selected files.
			_CutNotCopy = false;
			if (SelectionDrawn())
				this.CopyRegion();
			else
			{
				if (ataAnno.Annotations.SelectedAnnotations.Count > 0)
				{
					ataAnno.Annotations.Copy();
					this.StatusMessage = "Annotations copied to Clipboard.";
				}
				else
				{
					if ((ataThumbPage.SelectedItems.Count > 0) && _OpOnPages)
						CopyPages();
					else
						CopyFiles(string.Empty);
				}
			}
		}

		/// <summary>
		/// Command for binding
		/// </summary>
		public ICommand CopyTextCommand
		{
			get
			{
				// Enabled only when the displayed file is a PDF, since the text comes from the PDF
				// page.
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return FileTypes.IsInType(this._DisplayFile, new string[] { "pdf" }); },
					ExecuteDelegate = x => { this.CopyText(); }
				};
			}
		}

		/// <summary>
		/// Command for binding
		/// </summary>
		public ICommand CopyRegionCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return this.SelectionDrawn(); },
					ExecuteDelegate = x => { this.CopyRegion(); }
				};
			}
		}

		/// <summary>
		/// Command for binding
		/// </summary>
		public ICommand CopyFilesCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return ((this.ataThumbFolder != null) && (this.ataThumbFolder.SelectedItems.Count > 0)); },
					ExecuteDelegate = x => { this.CopyFiles(string.Empty); }
				};
			}
		}

		/// <summary>
		/// Command for binding
		/// </summary>
		public ICommand CopyPagesCommand
		{
			get
			{
				return new SimpleCommand
				{
					CanExecuteDelegate = x => { return ((this.ataThumbPage != null) && (this.ataThumbPage.SelectedItems.Count > 0)); },
					ExecuteDelegate = x => { this.CopyPages(); }
				};
			}
		}

	#endregion

		#endregion
	}
}
