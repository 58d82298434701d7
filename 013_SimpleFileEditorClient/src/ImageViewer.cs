/*
 * Wraps a WPF image editor in a Windows Forms UserControl that is registered as an ActiveX
 * control, so COM hosts can embed a document viewer. The constructor registers the imaging
 * license, hosts the editor in an ElementHost, and subscribes to the editor's events so they can
 * be re-raised as COM events with plain parameters. WndProc and ValidationHandler reproduce enter,
 * leave and validation behaviour the host would not otherwise deliver. Most properties and methods
 * forward to the editor's bd object. The position and size setters take twips and convert them to
 * pixels, and the color properties convert between OLE color integers and Color values.
 */
#region 'Usings'
using System;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using Simple.ImageControls;
using Microsoft.Win32;
#endregion

namespace Simple.FileEditor.Client
{
    /// <summary>
    /// ClassId fixes the COM class GUID. ComSourceInterfaces ties the public events to
    /// IInteropUserControlEvents so COM hosts can sink them.
    /// </summary>
    [Guid(ClassId), ComSourceInterfaces(typeof(IInteropUserControlEvents)),
     ClassInterface(ClassInterfaceType.None)]
    public class ImageViewer : UserControl, IInteropUserControl
    {
        // ActiveX attributes
        public const string ClassId = "11022eea-55a5-46e1-9eb7-7b222f224fd8";
        /// <summary>
        /// Holds the interface and event-source GUIDs for this control. Changing them breaks
        /// existing COM registrations and clients built against them.
        /// </summary>
        public const string InterfaceId = "f735fc85-cc1b-4507-a097-2c38f2f313c2";
        public const string EventsId = "52ca01a8-f25c-4cf8-b88b-f0a905ad91ad";

        /// <summary>
        /// Called during COM registration and unregistration of the assembly. It hands the type to
        /// ComRegistration to add or remove the control's registry entries.
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never)]
        [ComRegisterFunction] static void Register(Type t) { ComRegistration.RegisterControl(t); }

        [EditorBrowsable(EditorBrowsableState.Never)]
        [ComUnregisterFunction] static void Unregister(Type t) { ComRegistration.UnregisterControl(t); }

        #region 'Event Delegates' 
        // Local delegate definitions
        public delegate void ClickEventHandler();
        /// <summary>
        /// These events use parameterless or primitive-argument delegates, so COM hosts can receive
        /// them without .NET event-argument types.
        /// </summary>
        public event ClickEventHandler Click;
        public delegate void DblClickEventHandler();
        public event DblClickEventHandler DblClick;
        public delegate void StartEventHandler(string EventText);
        public event StartEventHandler StartEvent;
        public delegate void FinishEventHandler(string EventText);
        public event FinishEventHandler FinishEvent;
        public delegate void FileListUpdatedHandler();
        public event FileListUpdatedHandler FileListUpdated;
        public delegate void SelectionRectDrawnHandler(int x, int y, int w, int h);
        public event SelectionRectDrawnHandler SelectionRectDrawn;
        public delegate void OCRClickHandler(string Result);
        public event OCRClickHandler OCRClick;
        public delegate void FileChangedHandler(string NewFile);
        public event FileChangedHandler FileChanged;
        public delegate void PageChangedHandler(int NewPage);
        public event PageChangedHandler PageChanged;

        //============================================================
        // Handling events fired on the containing WinForm UserControl
        private void InteropUserControl_Click(object sender, EventArgs e)
        {
            // Raises Click only when a handler is attached. With no subscriber the Windows Forms
            // click is simply dropped.
            if ((Click != null)) {
                Click();
            }
        }

        private void InteropUserControl_DblClick(object sender, EventArgs e)
        {
            if ((DblClick != null)) {
                DblClick();
            }
        }
        #endregion

        #region 'Control Manipulation'
        // Expose key virtual property wrappers
        public new bool Visible
        {
			// Visible and Enabled are redeclared with new so they appear on this class's own COM
			// surface, while still reading and writing the base control's values.
			get => base.Visible;
			set => base.Visible = value;
		}

        public new bool Enabled
        {
			get => base.Enabled;
			set => base.Enabled = value;
		}


        // ActiveX (OLE) colors and Windows colors differ. We must only
        // expose properties of the right type for those properties
        // that would use Color objects.
        public new int ForegroundColor
        {
            // COM hosts pass colors as OLE color integers. The getter converts the base Color to
            // an integer, and the setter converts the integer back before assigning it.
            get => ActiveXControlHelpers.GetOleColorFromColor(base.ForeColor);

            set => base.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(value);
        }

        public new int BackgroundColor
        {
			get => ActiveXControlHelpers.GetOleColorFromColor(base.BackColor);

			set => base.BackColor = ActiveXControlHelpers.GetColorFromOleColor(value);
		}

        /// <summary>
        /// The getter always returns null. The setter shows a message when given a non-null image,
        /// then always clears the base background image.
        /// </summary>
        public override Image BackgroundImage
        {
			get => null;

			set {
				if ((value != null)) {
					MessageBox.Show("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", "Information");
				}
				base.BackgroundImage = null;
			}
		}

        /// <summary>
        /// Passes focus-loss handling to ActiveXControlHelpers.HandleFocus.
        /// </summary>
        private void InteropUserControl_LostFocus(object sender, EventArgs e)
        {
            ActiveXControlHelpers.HandleFocus(this);
        }
        #endregion

        #region 'Image Viewer Behavior'

        /// <summary>
        /// The WPF editor that does the actual viewing. Nearly every public member here forwards to
        /// it or to its bd object.
        /// </summary>
        private Simple.ImageControls.ImageEditor imgEdit;
        private ElementHost imgEditHost;

        /// <summary>
        /// The license is registered before InitializeComponent, which is where the WPF editor is
        /// created. The handlers then forward control clicks, focus and child-added events, and
        /// editor events, to this class's COM events.
        /// </summary>
        public ImageViewer() : base()
        {

            Atalasoft.Licensing.AtalaLicense.SetAssemblyLicense("<?xml version='1.0' encoding='utf-8'?><License>  <Assembly>Atalasoft.dotImage.Barcoding.Reading</Assembly>  <Assembly>Atalasoft.PdfDoc</Assembly>  <Assembly>Atalasoft.dotImage</Assembly>  <Assembly>Atalasoft.DotTwain</Assembly>  <Assembly>Atalasoft.dotImage.Ocr</Assembly>  <Assembly>Atalasoft.dotImage.PdfReader</Assembly>  <Version>10.5</Version>  <Name>Atalasoft_ATL_Dravibex_Simple.FileEditor.Client_v10.5_2014-12-10</Name>  <ServerCPUs>4</ServerCPUs>  <TiedAssembly>Simple.FileEditor.Client</TiedAssembly>  <Flag name='AdvancedDocClean' />  <Flag name='AdvancedPhotoEffects' />  <Flag name='PdfTranslator' />  <Flag name='v2Signature' />  <Flag name='All1Dand2D' />  <Flag name='TextExtract'>on</Flag>  <Flag name='Document' />  <Signature>YOUR_ATALASOFT_LICENSE_SIGNATURE</Signature></License>" );
            InitializeComponent();

            // We start with the basic UserControl, which already offers
            // a rich behavior set. We must wire-up these defaults so that
            // the behavior matches the old one for our control. This 
            // gives us input validation and the enter key processing.
            DoubleClick += InteropUserControl_DblClick;
            // Uses base.Click because this class hides Click with its own COM event. Subscribing
            // through base reaches the underlying Control click event.
            base.Click += InteropUserControl_Click;
            //Tab events
            LostFocus += InteropUserControl_LostFocus;
            ControlAdded += InteropUserControl_ControlAdded;

            // Wire our rectDrawn event
            imgEdit.bd.SelectionRectDrawn += RaiseSelectionRectDrawn;
            // Forwards file, page, file-list and OCR-click events from the editor to the matching
            // public events through the Raise helpers below.
            imgEdit.bd.FileChanged += RaiseFileChanged;
            imgEdit.bd.PageChanged += RaisePageChanged;
            imgEdit.bd.FileListUpdated += RaiseFileListUpdated;
            imgEdit.bd.OCRClickDone += RaiseOCRClick;
            // Calls OnCreateControl explicitly at the end of construction.
            OnCreateControl();
        }

        /// <summary>
        /// The LinkDemand for unmanaged code applies to callers of this override, which handles raw
        /// window messages.
        /// </summary>
        [System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.LinkDemand, Flags = System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)]
        protected override void WndProc(ref Message m)
        {

            // Message 7 triggers OnEnter directly, so focus set by the host still produces an
            // Enter event.
            if ((m.Msg == 7))
                //Handle a case where a window receives WM_SETFOCUS without previously 
                //receiving a WM_MOUSEACTIVATE or WM_KEYDOWN.
                OnEnter(new EventArgs());
            else if ((m.Msg == 528))
            {
                //Detect mouse clicks.
                if ((m.WParam.ToInt32() == 513) | (m.WParam.ToInt32() == 516))
                {
                    // For message 528 with wParam 513 or 516, Enter is raised only when focus is
                    // not already inside the control, so a click on an already focused control
                    // doesn't raise Enter again.
                    if ((this.ContainsFocus == false))
                        OnEnter(new EventArgs());
                }
            }
            else if ((m.Msg == 2))
            {
                //Handle WM_DESTROY, in case the .NET destructor didn't run yet.
                if ((this.IsDisposed == false) & (this.Disposing == false))
                    //Destroy.
                    this.Dispose();
            }

            //Execute the normal processing.
            base.WndProc(ref m);
        }



        /// <summary>
        /// Each child control added gets ValidationHandler wired through ActiveXControlHelpers, so
        /// focus leaving any child can trigger the leave and validation sequence.
        /// </summary>
        private void InteropUserControl_ControlAdded(object sender, ControlEventArgs e)
        {
            ActiveXControlHelpers.WireUpHandlers(e.Control, ValidationHandler);
        }

        /// <summary>
        /// Does nothing while focus is still inside the control. Otherwise it raises Leave, and
        /// when CausesValidation is set it raises Validating. If Validating is cancelled, focus
        /// returns to ActiveControl when there is one, and otherwise Validated is raised.
        /// </summary>
        internal void ValidationHandler(object sender, EventArgs e)
        {
            if ((this.ContainsFocus))
                return; // We're still focused

            // Manufacture the RE-validation messages
            OnLeave(e);
            if ((CausesValidation))
            {
                System.ComponentModel.CancelEventArgs args = new System.ComponentModel.CancelEventArgs();
                OnValidating(args);

                // If somebody canceled, revert focus back to us
                if ((args.Cancel))
                {
                    if (ActiveControl != null)
                        ActiveControl.Focus();
                }
                else
                {
                    // Manufacture the re-validation message
                    OnValidated(e);
                }
            }
        }
        /// <summary>
        /// Only calls the base implementation, so the explicit call in the constructor does no more
        /// than the base method does.
        /// </summary>
        protected override void OnCreateControl()
        {
            // UserControl was already there, so we don't need to 
            // call its base functions

            // Actual call to OnCreateControl()
            base.OnCreateControl();
        }

        /// <summary>
        /// Scales the selection from render pixels to save-resolution pixels before raising the
        /// event. For example, with SaveResolution 300 and RenderResolution 100 the multiplier is
        /// 3, so a selection at 10,20 sized 50x40 is reported as 30,60,150,120. Each value is
        /// truncated to an int.
        /// </summary>
        private void RaiseSelectionRectDrawn()
        {
            if (SelectionRectDrawn != null)
            {
                // Make sure the new coordinates as compatible with the save rectangle
                double renderMultiplier = (double)imgEdit.bd.SaveResolution / (double)imgEdit.bd.RenderResolution;
                SelectionRectDrawn((int)(imgEdit.bd.SelX * renderMultiplier), (int)(imgEdit.bd.SelY * renderMultiplier), (int)(imgEdit.bd.SelWidth * renderMultiplier), (int)(imgEdit.bd.SelHeight * renderMultiplier));
            }
        }

        private void RaiseOCRClick(string Result)
        {
            if (OCRClick != null)
                OCRClick(Result);
        }

        private void RaiseFileChanged(string newFile)
        {
            if (FileChanged != null)
                FileChanged(newFile);
        }

        private void RaisePageChanged(int newPage)
        {
            if (PageChanged != null)
                PageChanged(newPage);
        }

        private void RaiseFileListUpdated()
        {
            if (FileListUpdated != null)
                FileListUpdated();
        }

        /// <summary>
        /// Raises StartEvent with the fixed text "Starting Process" when a handler is attached.
        /// </summary>
        public void StartProcessing()
        {
            if (StartEvent != null)
                StartEvent("Starting Process");
        }

        public string Image
        {
            get => imgEdit.Image;

			set => imgEdit.Image = value;
		}

        public int PageCount
        {
			get =>  imgEdit.PageCount;
		}

        public int PageNumber
        {
            get => imgEdit.PageNumber;

			set => imgEdit.PageNumber = value;
		}

        /// <summary>
        /// Returns 0 whenever any part of the chain to the displayed image's color depth throws,
        /// such as when no image is shown.
        /// </summary>
        public int ColorDepth
        {
            get
            {
                try
                {
                    return imgEdit.bd.ataAnno.ImageViewer.Image.ColorDepth;
                }
                catch
                {
                    return 0;
                }
            }
        }

        public bool Processing
        {
            get => imgEdit.bd.ProcessingInBackground;
        }

        public void CancelProcessing()
        {
            imgEdit.bd.CancelCurrentOp();
        }

        public void ZoomTo(int x, int y, int w, int h)
        {
            imgEdit.bd.ZoomTo(x, y, w, h);
        }

        /// <summary>
        /// The setter clears the editor's current list before copying each path in order, so value
        /// must not be null.
        /// </summary>
        public string[] FileList
        {
            get => imgEdit.bd.GetFileList();

			set {
                imgEdit.bd.CurrentFileList.Clear();
                foreach (string f in value)
                    imgEdit.bd.CurrentFileList.Add(f);
            }
        }

        public double Zoom
        {
            get => imgEdit.bd.PageZoom;

			set => imgEdit.bd.PageZoom = value;
		}

        /// <summary>
        /// The getter exposes the viewer's AutoZoom mode as its integer value. The setter casts the
        /// integer back to the WPF AutoZoomMode and silently ignores any exception from the
        /// assignment.
        /// </summary>
        public int ZoomMode
        {
            get => (int)imgEdit.bd.ataAnno.ImageViewer.AutoZoom;

			set {
                try
                {
                    imgEdit.bd.ataAnno.ImageViewer.AutoZoom = (Atalasoft.Imaging.Wpf.AutoZoomMode)value;
                }
                catch
                {

                }
            }
        }

        public string PdfPassword
        {
            get => imgEdit.bd.PdfPassword;

			set => imgEdit.bd.PdfPassword = value;
		}

        /// <summary>
        /// Saves the layout with an empty file name and then shuts down the editor. Any exception
        /// from either step is swallowed, so Exit never throws.
        /// </summary>
        public void Exit()
        {
            try
            {
                imgEdit.SaveLayout("");
                imgEdit.bd.Exit(null, null);
            }
            catch 
            {
            }
        }

        public void LoadLayout(string fileName = "")
        {
            imgEdit.LoadLayout(fileName);
        }

        public void SaveLayout(string fileName = "")
        {
            imgEdit.SaveLayout(fileName);
        }

        /// <summary>
        /// The getters return pixels, but the setters treat the incoming value as twips and convert
        /// it to pixels. Each setter keeps the other coordinate, or the other dimension, at its
        /// current pixel value.
        /// </summary>
        public int left
        {
            get => this.Location.X;

			set => this.Location = new Point((int)Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsX(value), top);
		}

        public int top
        {
            get => this.Location.Y;

			set => this.Location = new Point(left, (int)Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsY(value));
		}

        public int width
        {
            get => this.Size.Width;

			set => this.Size = new Size((int)Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsX(value), height);
		}

        public int height
        {
            get => this.Size.Height;

			set => this.Size = new Size(width, (int)Microsoft.VisualBasic.Compatibility.VB6.Support.TwipsToPixelsY(value));
		}

        public void BurnAnnotations()
        {
            imgEdit.bd.BurnAnnotations();
        }

        public void SetFileTypes(string newTypes)
        {
            imgEdit.bd.ExtensionFilter = newTypes;
        }

        /// <summary>
        /// OCR-click mode is switched off first, so only action 5 leaves it on. Actions 2, 3 and 5
        /// turn on mouse selection, 0 zoom and 4 pan, and any other value sets MouseNone.
        /// </summary>
        public void SetMouseAction(int ActionType)
        {
            imgEdit.bd.OCRClickMode = false; // Default is that it's off

            switch (ActionType)
            {
                case 2: // Select text
                    imgEdit.bd.MouseSelect = true;
                    break;
                case 3: // Select zones
                    imgEdit.bd.MouseSelect = true;
                    break;
                case 5: // OCR on click
                    imgEdit.bd.MouseSelect = true;
                    imgEdit.bd.OCRClickMode = true;
                    break;
                case 0: // Zoom
                    imgEdit.bd.MouseZoom = true;
                    break;
                case 4: // Pan
                    imgEdit.bd.MousePan = true;
                    break;
                default:
                    imgEdit.bd.MouseNone = true;
                    break;
            }


        }

        public void RefreshFile()
        {
            imgEdit.bd.RefreshFile();
        }

        public void RefreshPage()
        {
            imgEdit.bd.RefreshPage();
        }
        public void ClearDisplay(bool ClearFolder)
        {
            imgEdit.ClearDisplay(ClearFolder);
        }

        /// <summary>
        /// Passes the coordinate strings to the editor's AddRectangles. DrawZone wraps a single
        /// string in a one-element array and takes the same path.
        /// </summary>
        public void DrawZones(string[] coordinates)
        {
            imgEdit.bd.AddRectangles(coordinates);
        }

        public void DrawZone(string coordinates)
        {
            imgEdit.bd.AddRectangles(new string[] { coordinates });
        }

        /// <summary>
        /// Also sets the scale applied to selection coordinates in RaiseSelectionRectDrawn, since
        /// that factor is SaveResolution divided by RenderResolution.
        /// </summary>
        public int SaveResolution
        {
            get => imgEdit.bd.SaveResolution;
            set => imgEdit.bd.SaveResolution = value;
        }
        #endregion

        #region 'Designer Code'

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Disposes the designer component container only on an explicit dispose, then always
        /// defers to the base implementation.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates an ElementHost docked to fill the control and sets the WPF ImageEditor as its
        /// child, so the editor resizes with the ActiveX control.
        /// </summary>
        private void InitializeComponent()
        {
            imgEditHost = new ElementHost();
            imgEdit = new Simple.ImageControls.ImageEditor();
            SuspendLayout();
            imgEditHost.Dock = DockStyle.Fill;
            imgEditHost.Location = new System.Drawing.Point(0, 0);
            imgEditHost.Name = "imgEditHost";
            imgEditHost.Size = new System.Drawing.Size(801, 548);
            imgEditHost.TabIndex = 0;
            imgEditHost.Child = imgEdit;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add(imgEditHost);
            Name = "ImageViewer";
            Size = new Size(801, 548);
            ResumeLayout(false);

        }
        #endregion
    }
}
