/*
 * Partial BrowserData members behind the image viewer's controls: click-to-read OCR, the mouse
 * tool toggles, paging and zoom commands, and batch file and image operations, each exposed as an
 * ICommand or a method the view calls. Each command getter builds a new SimpleCommand whose
 * CanExecute reads the shared fields (_PageNumber, _OpOnPages, feature flags) and whose Execute
 * changes the viewer or starts work. Long jobs run on a named STA worker thread started with a
 * StartTimer/StopTimer pair, and they poll _CancelClicked between files. OCRClick keeps its state
 * in _OCRClickAppend and _OCRClickResult across calls, and ProcessCommand uses _DoubleProcess to
 * refuse a second entry while it is running.
 */
using System;
using System.Linq;
using Simple.ImageEdit;
using SFF = Simple.FileFunctions;
using SCC = Simple.ControlLibrary;

namespace Simple.ImageControls.FileModel
{ 
  public partial class BrowserData : System.ComponentModel.INotifyPropertyChanged
  {
        /// <summary>
        /// Looks up the word at x,y and accumulates it. When a PDF is shown it first reads the PDF
        /// text layer, and it falls back to image OCR otherwise. With append true the words are
        /// joined into _OCRClickResult. A later call with append false ends the run and reports the
        /// text. Trace: click "A" (append) gives "A" and sets the flag; click "B" (append) gives "A
        /// B"; a final plain click skips the lookup, keeps "A B", clears the flag and calls
        /// OCRClickDone("A B").
        /// </summary>
        public string OCRClick(int x, int y, bool append)
        {
          // The wait cursor is disposed when the using block exits, including when an exception is
          // thrown.
          using (new SFF.WaitCursor())
          {
            string OCRResult = String.Empty;
            if (PdfDisplayed())
            {
              // A plain click that closes an append run does not look anything up, because the
              // accumulated text is what gets reported.
              if (_OCRClickAppend && !append)
              {
                OCRResult = String.Empty;
              }
              else
              {
                // _PageNumber is 1-based and the PDF call takes a zero-based page, so page 3 is
                // passed as 2. The viewer image's resolution goes along with the point.
                OCRResult = annoEdit.GetPDFTextPoint(_DisplayFile, _PageNumber - 1, x, y, ataViewer.Image.Resolution);
              }
            }
            // Runs when no PDF is displayed, and also when the PDF path ran but
            // annoEdit.CurrentPageText is empty; in that second case the image OCR result replaces
            // the PDF lookup's result.
            if (!PdfDisplayed() || String.IsNullOrEmpty(annoEdit.CurrentPageText))
            {
              if (_OCRClickAppend && !append)
              {
                OCRResult = String.Empty;
              }
              else
              {
                OCRResult = imgOCR.GetWordAtPoint(x, y, ataViewer.Image);
              }
            }

            // In append mode the first click of a run starts the text fresh, and every later click
            // adds a space and the new word.
            if (append)
            {
              if (_OCRClickAppend)
              {
                _OCRClickResult += @" " + OCRResult;
              }
              else
              {
                _OCRClickResult = OCRResult;
              }
              _OCRClickAppend = true;
            }
            else
            {
              // A single plain click with no run in progress uses its own lookup. If a run was in
              // progress, the accumulated text is kept and this click's empty result is ignored.
              if (!_OCRClickAppend)
              {
                _OCRClickResult = OCRResult;
              }
              _OCRClickAppend = false;

              // OCRClickDone is raised only on a plain click, so listeners see the finished text
              // once per run and never the partial text.
              OCRClickDone(_OCRClickResult);
            }

            // The status bar shows the running text after every click, appended or not.
            StatusMessage = _OCRClickResult;
            return _OCRClickResult;
          }
        }

        /// <summary>
        /// Mouse mode flag. The setter acts only when the value changes. Setting it true removes
        /// the viewer's mouse tool and turns off annotation interaction. Setting it false changes
        /// only the flag. This setter does not clear the other Mouse* flags.
        /// </summary>
        public bool MouseNone
        {
          get { return _MouseNone; }
          set
          {
            if (value != _MouseNone)
            {
              _MouseNone = value;

              if (value)
              {
                ataViewer.MouseTool = null;
                ataAnno.Annotations.InteractMode = Atalasoft.Annotate.AnnotateInteractMode.None;
              }
              NotifyPropertyChanged("MouseNone");
            }
          }
        }

        /// <summary>
        /// Setting true installs a new ZoomMouseTool whose left button zooms in and which zooms to
        /// a dragged selection. Setting false leaves whatever tool is current in place.
        /// </summary>
        public bool MouseZoom
        {
          get { return _MouseZoom; }
          set
          {
            if (value != _MouseZoom)
            {
              _MouseZoom = value;

              if (value)
              {
                Atalasoft.Imaging.Wpf.ZoomMouseTool tool = new Atalasoft.Imaging.Wpf.ZoomMouseTool();
                tool.LeftButtonTool = Atalasoft.Imaging.Wpf.ZoomToolMode.ZoomIn;
                tool.AutoZoomSelection = true;

                ataViewer.MouseTool = tool;
              }
              NotifyPropertyChanged("MouseZoom");
            }
          }
        }

        /// <summary>
        /// Setting true installs a new PanningMouseTool. Setting false only clears the flag and
        /// notifies.
        /// </summary>
        public bool MousePan
        {
          get { return _MousePan; }
          set
          {
            if (value != _MousePan)
            {
              _MousePan = value;

              if (value)
              {
                ataViewer.MouseTool = new Atalasoft.Imaging.Wpf.PanningMouseTool();
              }
              NotifyPropertyChanged("MousePan");
            }
          }
        }

        /// <summary>
        /// Each true assignment builds a new SelectionMouseTool and hooks its SelectionChanged to
        /// ataAnno_SelectionChanged. CropImage only works while this tool is the viewer's
        /// MouseTool.
        /// </summary>
        public bool MouseSelect
        {
          get { return _MouseSelect; }
          set
          {
            if (value != _MouseSelect)
            {
              _MouseSelect = value;

              if (value)
              {
                Atalasoft.Imaging.Wpf.SelectionMouseTool tool = new Atalasoft.Imaging.Wpf.SelectionMouseTool();
                tool.SelectionChanged += ataAnno_SelectionChanged;
                ataViewer.MouseTool = tool;
              }
              NotifyPropertyChanged("MouseSelect");
            }
          }
        }

        /// <summary>
        /// Page numbers run from 1 to _PageCount. Execute goes through the PageNumber property
        /// rather than the field, so the property's setter runs on every page change. CanExecute
        /// reads the fields directly.
        /// </summary>
        public System.Windows.Input.ICommand PageNextCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return _PageNumber < _PageCount; },
                    ExecuteDelegate = (x) => { PageNumber++; }
                };
            }
        }
        /// <summary>
        /// Disabled on page 1, so PageNumber never drops below 1 through this command.
        /// </summary>
        public System.Windows.Input.ICommand PageBackCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return _PageNumber > 1; },
                    ExecuteDelegate = (x) => { PageNumber--; }
                };
            }
        }
        /// <summary>
        /// Enabled under the same rule as PageBack; it jumps straight to page 1.
        /// </summary>
        public System.Windows.Input.ICommand PageFirstCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return _PageNumber > 1; },
                    ExecuteDelegate = (x) => { PageNumber = 1; }
                };
            }
        }
        /// <summary>
        /// Enabled under the same rule as PageNext; it jumps to PageCount through the PageNumber
        /// setter.
        /// </summary>
        public System.Windows.Input.ICommand PageLastCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return _PageNumber < _PageCount; },
                    ExecuteDelegate = (x) => { PageNumber = PageCount; }
                };
            }
        }

        /// <summary>
        /// Always enabled. It does nothing when imgEdit is null, and any exception from LoadLayout
        /// is swallowed.
        /// </summary>
        public System.Windows.Input.ICommand RestoreLayoutCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return true; },
                    ExecuteDelegate = (x) => { try { imgEdit?.LoadLayout("default"); } catch { } }
                };
            }
        }

        /// <summary>
        /// Adds 0.1 to the viewer's zoom, for example 1.0 to 1.1. The result is copied into the
        /// _PageZoom field, which bypasses the PageZoom setter and its exponential mapping, and
        /// then a change notification is raised. Exceptions from the viewer are swallowed.
        /// </summary>
        public System.Windows.Input.ICommand ZoomInCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { try { ataViewer.Zoom = ataViewer.Zoom + .1; _PageZoom = ataViewer.Zoom; NotifyPropertyChanged("PageZoom"); } catch { } }
                };
            }
        }
        /// <summary>
        /// Subtracts 0.1 from the viewer's zoom and mirrors the result into _PageZoom the same way.
        /// Any exception the viewer throws for the new value is swallowed.
        /// </summary>
        public System.Windows.Input.ICommand ZoomOutCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { try { ataViewer.Zoom = ataViewer.Zoom - .1; _PageZoom = ataViewer.Zoom; NotifyPropertyChanged("PageZoom"); } catch { } }
                };
            }
        }
        /// <summary>
        /// Sets the zoom to exactly 1 and publishes that value as PageZoom.
        /// </summary>
        public System.Windows.Input.ICommand ZoomFullCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { ataViewer.Zoom = 1; _PageZoom = ataViewer.Zoom; NotifyPropertyChanged("PageZoom"); }
                };
            }
        }
        /// <summary>
        /// Switches the viewer to best-fit auto zoom, then reads back the zoom the viewer picked so
        /// PageZoom shows the real factor.
        /// </summary>
        public System.Windows.Input.ICommand ZoomFitCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { ataViewer.AutoZoom = Atalasoft.Imaging.Wpf.AutoZoomMode.BestFit; _PageZoom = ataViewer.Zoom; NotifyPropertyChanged("PageZoom"); }
                };
            }
        }
        /// <summary>
        /// Same as ZoomFit, but fits the page width.
        /// </summary>
        public System.Windows.Input.ICommand ZoomWidthCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { ataViewer.AutoZoom = Atalasoft.Imaging.Wpf.AutoZoomMode.FitToWidth; _PageZoom = ataViewer.Zoom; NotifyPropertyChanged("PageZoom"); }
                };
            }
        }
        /// <summary>
        /// The setter accepts only values strictly between 0.001 and 100 that differ from the
        /// current one. Values above 1 are mapped exponentially: 2 becomes a viewer zoom of 10, and
        /// 1.5 becomes about 3.16. Values up to 1 pass through unchanged. The raw value is stored,
        /// while the Zoom commands store the viewer's actual factor. The notification fires even
        /// for a rejected value, so bound controls re-read the old one.
        /// </summary>
        public double PageZoom
        {
            get { return _PageZoom; }
            set
            {
                if (_PageZoom != value && value > .001 && value < 100)
                {
                    _PageZoom = value;
                    if(value>1)
                    {
                        ataViewer.Zoom = Math.Pow(10, value - 1);
                    }
                    else
                    {
                        ataViewer.Zoom = value;
                    }

                    // The scrollbars are forced visible and the scroll info is invalidated, so the
                    // scroll extents follow the new zoom.
                    ataViewer.HorizontalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Visible;
                    ataViewer.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Visible;
                    ataViewer.InvalidateScrollInfo();
                }
                NotifyPropertyChanged("PageZoom");
            }
        }
        /// <summary>
        /// Centers the given image rectangle in the viewer and makes both scrollbars visible.
        /// </summary>
        public void ZoomTo(int x, int y, int w, int h)
        {
            ataViewer.CenterInViewer(new System.Windows.Rect(x, y, w, h), true);
            ataViewer.VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Visible;
            ataViewer.HorizontalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Visible; 
        }

        /// <summary>
        /// Toggles between page mode and file mode through the OpOnFiles/OpOnPages properties, so
        /// their setters run, and moves focus to the matching thumbnail strip.
        /// </summary>
        public System.Windows.Input.ICommand SwitchWindows
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ImageDisplayed(); },
                    ExecuteDelegate = (x) => { if (_OpOnPages) { OpOnFiles = true; ataThumbFolder.Focus(); } else { OpOnPages = true; ataThumbPage.Focus(); } }
                };
            }
        }

        /// <summary>
        /// Converts the selected files, OCRs them, or both, on a background thread. An empty
        /// FileType means OCR only, which skips the type check and the confirmation. OCR with a PDF
        /// target produces PDFs through OCRBatch and skips ConvertFiles. OCR with any other target
        /// first writes text output and then converts. BW switches the color conversion option to 1
        /// for the conversion and back to 0 afterward.
        /// </summary>
        public void ConvertSpawn(string FileType, bool OCR, bool BW = false)
   {
     try
     {
       // Without the full feature set, FreeFeature is called and nothing is converted.
       if (!EnableAllFeatures)
       {
         FreeFeature("Convert");
         return;
       }

       if (!String.IsNullOrEmpty(FileType))
       {
         // Target types outside the listed extensions return silently, with no message.
         if (!SFF.FileTypes.IsInType(FileType, new string[] { @"jpg,jpe,gif,png,bmp,tif,ico,pdf" }))
         {
           return;
         }

         // If the user answers No, the method returns before anything is cleared or started.
         if (!SCC.Dialogs.MsgBoxYesNo(@"Selected files will be converted to " + FileType.ToUpper() + @" format and originals will be removed. This process cannot be undone. Continue?", "Process Files"))
         {
           return;
         }
       }

       // These steps run on the calling thread, before the worker starts.
       ClearImage();
       imgOCR.ClearProgress();

       System.Threading.Thread thread = new System.Threading.Thread(() =>
       {
         // The selection is read on the worker thread when it starts, not when the command is
         // invoked.
         string[] selFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);

         // When OCR runs and the target is PDF, OCRBatch produces the output and this path returns
         // before ConvertFiles.
         if (OCR && SFF.FileTypes.IsPDF(FileType))
         {
           StartTimer(selFiles.Length, 250, @"OCR");

           imgOCR.OCRBatch(selFiles, FileType, true);

           StopTimer(@"OCR Convert", true);
           return;
         }
         // This runs before any conversion, so OCR reads the selected file paths as they were taken
         // at the start.
         if (OCR)
         {
           // In the OCR-only and OCR-then-convert cases, the progress timer is sized by the number
           // of selected files.
           StartTimer(selFiles.Length, 250, @"OCR");

           imgOCR.OCRBatch(selFiles, @"txt", false);

           StopTimer(@"OCR Convert", true);
         }
         if (!String.IsNullOrEmpty(FileType))
         {
           // Count() on the array gives the same number as Length. It sizes the conversion
           // progress.
           StartTimer(selFiles.Count(), 200, @"Convert");

           if (BW)
           {
             // Option 1 is set only around the conversion when BW is requested.
             annoEdit.SetColorConvertOption(1);
           }

           annoEdit.ConvertFiles(selFiles, FileType);

           if (BW)
           {
             // The option is set back to 0 after conversion, so later conversions are not
             // affected.
             annoEdit.SetColorConvertOption(0);
           }
           StopTimer(@"Convert", false);
         }
       });

       // SetApartmentState must be called before Start; the thread gets its name before it starts.
       thread.SetApartmentState(System.Threading.ApartmentState.STA);
       thread.Name = @"Convert";
       thread.Start();
     }
     catch (Exception ex)
     {
       // This catch covers only the checks and the thread start on the calling thread. Exceptions
       // inside the worker lambda do not reach it.
       HandleErr(ex);
     }
   }
   /// <summary>
   /// Exports to a PDF chosen in a save dialog that opens in the current folder. If the file
   /// exists, Yes appends to it and No overwrites it. Cancelling the dialog gives an empty path and
   /// ends the method.
   /// </summary>
   private void ExportSpawn()
   {
     try
     {
       if (!EnableAllFeatures)
       {
         FreeFeature("Export");
         return;
       }

       string DestFile = SCC.Dialogs.SaveDialog(_DisplayFolder, String.Empty, @".pdf");

       if (String.IsNullOrEmpty(DestFile))
       {
         return;
       }

       bool Overwrite = true;

       if (System.IO.File.Exists(DestFile) && SCC.Dialogs.MsgBoxYesNo("Append to existing file?", "Export Files"))
       {
         Overwrite = false;
       }

       // File mode, or page mode with a non-null SelectedPages, exports files on a worker thread
       // after clearing the image. Page mode with SelectedPages null exports pages on the calling
       // thread.
       if (!_OpOnPages || SelectedPages != null)
       {
         ClearImage();

         System.Threading.Thread thread = new System.Threading.Thread(() =>
         {
           ExportSelectedFiles(DestFile, Overwrite);
         });

         thread.SetApartmentState(System.Threading.ApartmentState.STA);
         thread.Name = @"Export";
         thread.Start();
       }
       else
       {
         ExportSelectedPages(DestFile, Overwrite);
       }

     }
     catch (Exception ex)
     {
       HandleErr(ex);
     }
   }
   /// <summary>
   /// Renames each selected file after the first barcode found in it. If nothing is selected, the
   /// displayed file is used. The new name keeps the file's folder and extension, has invalid
   /// characters replaced with "_", and is made unique before the move.
   /// </summary>
   private void BarcodeSpawn()
   {
     try
     {
       if (!EnableAllFeatures)
       {
         FreeFeature("Barcode");
         return;
       }
            // DestFile is captured by the worker lambda and reused for every file, holding first
            // the barcode text and then the target path.
            string DestFile = string.Empty;

            // One BarcodeEditor is built on the calling thread and shared by every file on the
            // worker.
            Simple.BarcodeEdit.BarcodeEditor bc = new BarcodeEdit.BarcodeEditor("",null);

            ClearImage();

       System.Threading.Thread thread = new System.Threading.Thread(() =>
       {
         string[] selFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);

         // An empty selection falls back to the displayed file, so the loop always has at least
         // one entry.
         if (selFiles.Length==0)
         {
           selFiles = new string[] { _DisplayFile };
         }

         StartTimer(selFiles.Count(), 200, @"Processing");

         foreach (string file in selFiles)
         {
           // Progress advances once per file, before that file is read.
           UpdateProgress("");

           DestFile = bc.GetFirstBarcode(file); 

           // An empty string from GetFirstBarcode means no barcode was found, and the file is left
           // in place.
           if(DestFile.Length>0)
           {
             StatusMessage = @"Found: " + DestFile + " in " + file;
             // The barcode text gets the original file's extension through SetType and is placed
             // in the original file's folder.
             DestFile = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(file), SFF.FileTypes.SetType(DestFile, SFF.FileTypes.GetFileExtension(file)));
             DestFile = SFF.Files.UniqueFile(SFF.Files.ReplaceInvalidFileChars(DestFile, @"_"), 4, @"-", false);

             SFF.Files.Move(file, DestFile, false, false, false);
           }
           else
           {
             StatusMessage = @"No Barcodes in " + file;
           }

           // Cancel is checked after each file, so the current file always finishes. The break
           // still reaches StopTimer.
           if (_CancelClicked)
           {
             break;
           }
         }
         StopTimer(@"Processing", false);
       });

       thread.SetApartmentState(System.Threading.ApartmentState.STA);
       thread.Name = @"BarcodeRead";
       thread.Start();
     }
     catch (Exception ex)
     {
       HandleErr(ex);
     }
   }
   /// <summary>
   /// Runs ProcessFunction on a named STA thread between StartTimer(100, 200, name) and
   /// StopTimer(name, Refresh). ClearImage runs on the calling thread first when Clear is set. An
   /// exception from ProcessFunction is handed to HandleErr, and StopTimer still runs afterward.
   /// </summary>
   public void ProcessSpawn(Action ProcessFunction, string ProcessName, bool Clear = false, bool Refresh = false)
   {
     if (Clear)
     {
       ClearImage();
     }

     System.Threading.Thread thread = new System.Threading.Thread(() =>
     {
       StartTimer(100, 200, ProcessName);

       try
       {
         ProcessFunction();
       }
       catch (Exception ex)
       {
         HandleErr(ex);
       }

       StopTimer(ProcessName, Refresh);
     });

     thread.SetApartmentState(System.Threading.ApartmentState.STA);
     thread.Name = ProcessName;
     thread.Start();
   }
        /// <summary>
        /// Applies an image command to the selected files, the selected pages or the current page.
        /// _DoubleProcess is set inside try and reset in finally, so every return clears it. It
        /// guards only the synchronous part; work handed to ProcessSpawn keeps running after the
        /// flag is cleared. In the free feature set only RotateCommand is allowed.
        /// </summary>
        private void ProcessCommand(Atalasoft.Imaging.ImageProcessing.ImageCommand command)
        {
            // This check sits before the try, so a rejected second call leaves the flag untouched
            // for the call still in progress.
            if (_DoubleProcess)
                return;

            try
            {
                _DoubleProcess = true;

                if (!EnableAllFeatures && !(command is Atalasoft.Imaging.ImageProcessing.Transforms.RotateCommand))
                {
                    FreeFeature("Image Processing");
                    return;
                }

                // Returns without doing anything in two cases: page mode with no image loaded, or
                // file mode while _fileBeingProcessed is set.
                if ((ataViewer.Image == null && _OpOnPages) || (!String.IsNullOrEmpty(_fileBeingProcessed) && _OpOnFiles))
                {
                    return;
                }

                annoEdit.ClosePDF();

                // The selected page thumbnail indices are saved before processing starts.
                _SelectedThumbs = ThumbnailEdit.GetSelectedIndices(ataThumbPage);

                if (!_OpOnPages)
                {
                    // An undo copy is made only when at most one file is selected. Multi-file runs
                    // have no undo copy.
                    if (ataThumbFolder.SelectedItems.Count <= 1)
                    {
                        CreateUndoFile(_DisplayFile);
                    }
                    string[] selFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);
                    _filesToProcess = selFiles;

                    // The even, odd and all selection toggles are cleared before file-mode
                    // processing starts.
                    SelectEvenChecked = false;
                    SelectOddChecked = false;
                    SelectAllChecked = false;

                    StatusMessage = "Processing " + selFiles.Count().ToString() + @" file(s).";

                    ProcessSpawn(() => {
                        annoEdit.ProcessMultipleFiles(command, selFiles, SaveResolution, SaveResolution);
                    }, "Image Processing", true);
                }
                else
                {
                    // In page mode an undo copy of the displayed file is always made, however many
                    // pages are selected.
                    CreateUndoFile(_DisplayFile);

                    FileEditor.FileFramePair[] selPages = ThumbnailEdit.GetSelectedPages(ataThumbPage);

                    if (selPages == null)
                    {
                        // With no page selection the current page is used, converted to a
                        // zero-based frame: page 1 becomes frame 0.
                        selPages =new FileEditor.FileFramePair[]{ new FileEditor.FileFramePair(_DisplayFile, _PageNumber-1)};
                    }

                    // Two or more pages are processed on a background thread. A single page is
                    // processed on the calling thread.
                    if (selPages.Count()>1)
                    {
                        StatusMessage = "Processing " + selPages.Count().ToString() + @" page(s).";

                        ProcessSpawn(() =>
                        {
                            annoEdit.ProcessPages(command, selPages, SaveResolution, SaveResolution);
                        }, "Image Processing", true);
                    }
                    else
                    {
                        // The single-page path clears the image, processes the page in place, and
                        // reloads it with RefreshPage.
                        ClearImage(true, false);
                        annoEdit.ProcessPages(command, selPages, SaveResolution, SaveResolution);
                        RefreshPage();
                    }
                }



            }
            catch (Exception ex)
            {
                HandleErr(ex);
            }
            finally
            {
                _DoubleProcess = false;
            }
        }

        /// <summary>
        /// Enabled only while ProcessingInBackground is true.
        /// </summary>
        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingInBackground; },
                    ExecuteDelegate = (x) => { CancelCurrentOp(); }
                };
            }
        }

        /// <summary>
        /// The three rotate commands pass 90, 180 and 270 degrees to ProcessCommand. Rotation is
        /// the only image command ProcessCommand allows in the free feature set.
        /// </summary>
        public System.Windows.Input.ICommand RotateRightCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => { ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Transforms.RotateCommand(90.0)); }
                };
            }
        }
        public System.Windows.Input.ICommand Rotate180Command
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => { ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Transforms.RotateCommand(180.0)); }
                };
            }
        }
        public System.Windows.Input.ICommand RotateLeftCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => { ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Transforms.RotateCommand(270.0)); }
                };
            }
        }
        /// <summary>
        /// Auto-deskew with LimitAngle 10 and crop mode Resize, sent through ProcessCommand like
        /// the other image commands.
        /// </summary>
        public System.Windows.Input.ICommand DeskewCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        Atalasoft.Imaging.ImageProcessing.Document.AutoDeskewCommand deskew = new Atalasoft.Imaging.ImageProcessing.Document.AutoDeskewCommand();
                        deskew.LimitAngle = 10;
                        deskew.CropMode = Atalasoft.Imaging.ImageProcessing.Document.AutoDeskewCropMode.Resize;
                        ProcessCommand(deskew);
                    }
                };
            }
        }

        /// <summary>
        /// Removes blobs between 40x40 and 150x150 pixels inside a 200-pixel band along each of the
        /// four edges; the corners lie in two bands. For a 2550x3300 image the bottom band covers y
        /// 3100–3300 and the right band x 2350–2550. The command is applied directly to the viewer
        /// image, not through ProcessCommand, so no feature check, undo copy or page selection
        /// applies.
        /// </summary>
        public System.Windows.Input.ICommand HolePunchRemoveCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        Simple.ImageEdit.CompositeCommand composite = new Simple.ImageEdit.CompositeCommand();
                        Atalasoft.Imaging.AtalaImage img = ataViewer.Image;
                        int edgeBand = 200;

                        int maxBlobWidth = 150;
                        int maxBlobHeight = 150;
                        int minBlobWidth = 40;
                        int minBlobHeight = 40;

                        System.Drawing.Rectangle leftreg = new System.Drawing.Rectangle(0, 0, edgeBand, img.Height);
                        Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand blobRemoveLeft = new Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand();
                        blobRemoveLeft.MaxObjectSize = new System.Drawing.Size(maxBlobWidth, maxBlobHeight);
                        blobRemoveLeft.MinObjectSize = new System.Drawing.Size(minBlobWidth,minBlobHeight);
                        blobRemoveLeft.RegionOfInterest = new Atalasoft.Imaging.ImageProcessing.RegionOfInterest(leftreg);
                        composite.Commands.Add(blobRemoveLeft);

                        System.Drawing.Rectangle topreg = new System.Drawing.Rectangle(0, 0, img.Width, edgeBand);
                        Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand blobRemoveTop = new Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand();
                        blobRemoveTop.MaxObjectSize = new System.Drawing.Size(maxBlobWidth, maxBlobHeight);
                        blobRemoveTop.MinObjectSize = new System.Drawing.Size(minBlobWidth, minBlobHeight);
                        blobRemoveTop.RegionOfInterest = new Atalasoft.Imaging.ImageProcessing.RegionOfInterest(topreg);
                        composite.Commands.Add(blobRemoveTop);

                        System.Drawing.Rectangle botreg = new System.Drawing.Rectangle(0, img.Height-edgeBand, img.Width, edgeBand);
                        Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand blobRemoveBottom = new Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand();
                        blobRemoveBottom.MaxObjectSize = new System.Drawing.Size(maxBlobWidth, maxBlobHeight);
                        blobRemoveBottom.MinObjectSize = new System.Drawing.Size(minBlobWidth, minBlobHeight);
                        blobRemoveBottom.RegionOfInterest = new Atalasoft.Imaging.ImageProcessing.RegionOfInterest(botreg);
                        composite.Commands.Add(blobRemoveBottom);

                        System.Drawing.Rectangle rightreg = new System.Drawing.Rectangle(img.Width - edgeBand, 0, edgeBand, img.Height);
                        Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand blobRemoveRight = new Atalasoft.Imaging.ImageProcessing.Document.BlobRemovalCommand();
                        blobRemoveRight.MaxObjectSize = new System.Drawing.Size(maxBlobWidth, maxBlobHeight);
                        blobRemoveRight.MinObjectSize = new System.Drawing.Size(minBlobWidth, minBlobHeight);
                        blobRemoveRight.RegionOfInterest = new Atalasoft.Imaging.ImageProcessing.RegionOfInterest(rightreg);
                        composite.Commands.Add(blobRemoveRight);

                        // Only the displayed image is replaced; nothing in this command saves it
                        // to the file.
                        ataViewer.Image = AtaFunctions.ApplyCommand(composite, ataViewer.Image,true);
                    }
                };
            }
        }
        /// <summary>
        /// Despeckle, border removal, invert and binarize each send a default-constructed command
        /// through ProcessCommand, with its feature, undo and selection handling.
        /// </summary>
        public System.Windows.Input.ICommand DespeckleCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Document.DocumentDespeckleCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand BlackBorderCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Document.BorderRemovalCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand InvertCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Channels.InvertCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand ResampleDPICommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        // Sends a ResampleCommand built with no arguments, leaving
                        // PageResolutionX/Y as they are.
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.ResampleCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand Resample200Command
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        // The page resolution properties are set to 200 through their setters
                        // before the resample command is issued; Resample300 does the same with
                        // 300.
                        PageResolutionX = 200;
                        PageResolutionY = 200;
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.ResampleCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand Resample300Command
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        PageResolutionX = 300;
                        PageResolutionY = 300;
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.ResampleCommand());
                    }
                };
            }
        }

        public System.Windows.Input.ICommand ConvertBWCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return ProcessingEnabled(); },
                    ExecuteDelegate = (x) => {
                        ProcessCommand(new Atalasoft.Imaging.ImageProcessing.Document.BinarizeCommand());
                    }
                };
            }
        }

        /// <summary>
        /// Enabled only while SelectionDrawn reports a selection.
        /// </summary>
        public System.Windows.Input.ICommand CropCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return SelectionDrawn(); },
                    ExecuteDelegate = (x) => {
                        CropImage();
                    }
                };
            }
        }
        /// <summary>
        /// Crops the displayed page to the selection tool's bounds. It returns when that tool is
        /// not the active mouse tool or its selection is empty. The bounds are truncated to whole
        /// pixels: X 10.7 becomes 10 and width 99.9 becomes 99. On success the page is saved with
        /// its annotations and its thumbnail is updated.
        /// </summary>
        private void CropImage()
        {
            Atalasoft.Imaging.Wpf.SelectionMouseTool selTool = ataViewer.MouseTool as Atalasoft.Imaging.Wpf.SelectionMouseTool;
            if (selTool == null || selTool.IsEmpty)
            {
                return;
            }

            // The undo copy is made before the pixel format check, so it also exists when the crop
            // is refused.
            CreateUndoFile(_DisplayFile);

            System.Windows.Rect cropArea = selTool.Bounds;
            System.Drawing.Rectangle cropRect = new System.Drawing.Rectangle((int)(cropArea.X), (int)(cropArea.Y), (int)(cropArea.Width), (int)(cropArea.Height));
            Atalasoft.Imaging.ImageProcessing.CropCommand cmd = new Atalasoft.Imaging.ImageProcessing.CropCommand(cropRect);

            if (cmd.IsPixelFormatSupported(ataViewer.Image.PixelFormat))
            {
                ataViewer.Image = AtaFunctions.ApplyCommand(cmd, ataViewer.Image);

                annoEdit.SaveImage(_DisplayFile, _PageNumber, ataAnno);
                UpdateCurrentThumb();
            }
            else
            {
                // Unsupported pixel formats leave the image unchanged and show a message.
                SCC.Dialogs.MsgBox(@"Crop not supported with this image format.");
            }
        }

        /// <summary>
        /// Runs pdfEdit.FixOneFile on the selected files, or on the displayed file when none is
        /// selected, through ProcessSpawn. A thumbnail is refreshed only when FixOneFile returns a
        /// positive count.
        /// </summary>
        public System.Windows.Input.ICommand FixPDFCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return FileOrPageSelected(1, false); },
                    ExecuteDelegate = (x) => {
                        try
                        {
                            string[] selFiles = ThumbnailEdit.GetSelectedFiles(ataThumbFolder);

                            if (selFiles.Length == 0)
                            {
                                selFiles = new string[] { _DisplayFile };
                            }

                            ProcessSpawn(() => {

                                // Restarts the timer that ProcessSpawn started with 100, now sized
                                // by the number of files.
                                StartTimer(selFiles.Length, 200, @"Fix PDF");

                                foreach (string file in selFiles)
                                {
                                    UpdateProgress(@"");
                                    if (pdfEdit.FixOneFile(file) > 0)
                                    {
                                        annoEdit.UpdateThumb(file);
                                    }

                                    if(_CancelClicked)
                                    {
                                        // Cancel returns from the lambda, which skips the last
                                        // UpdateProgress and this StopTimer. ProcessSpawn's own
                                        // StopTimer still runs.
                                        return;
                                    }
                                }
                                UpdateProgress(@"");
                                
                                StopTimer(@"Fix PDF");

                            }, "Fix PDF", true);

                        }
                        catch (Exception ex)
                        {
                            // This catch covers reading the selection and starting the thread.
                            // Errors inside the worker go to ProcessSpawn's HandleErr.
                            HandleErr(ex, true, "Fix PDF Error");
                        }
                    }
                };
            }
        }

        /// <summary>
        /// Enabled under the same selection rule as FixPDF. It starts BarcodeSpawn, which applies
        /// its own feature check.
        /// </summary>
        public System.Windows.Input.ICommand BarcodeCommand
        {
            get
            {
                return new SFF.SimpleCommand
                {
                    CanExecuteDelegate = (x) => { return FileOrPageSelected(1, false); },
                    ExecuteDelegate = (x) => {
                        BarcodeSpawn();
                    }
                };
            }
        }

    }
}
