namespace Simple.FileEditor.Client
{
    partial class SimpleViewer
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;


        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.ataThumbPage = new Atalasoft.Imaging.WinControls.ThumbnailView();
            this.ataAnno = new Atalasoft.Annotate.UI.AnnotateViewer();
            this.SuspendLayout();
            //
            // ataThumbPage
            //
            this.ataThumbPage.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top |
                        System.Windows.Forms.AnchorStyles.Bottom |
                        System.Windows.Forms.AnchorStyles.Left)));
            this.ataThumbPage.MultiSelect = false;
            this.ataThumbPage.SelectionRectangleBackColor = System.Drawing.Color.Transparent;
            this.ataThumbPage.SelectionRectangleDashStyle = System.Drawing.Drawing2D.DashStyle.Solid;
            this.ataThumbPage.SelectionRectangleLineColor = System.Drawing.Color.Black;
            this.ataThumbPage.ThumbnailOffset = new System.Drawing.Point(0, 0);
            this.ataThumbPage.ThumbnailSize = new System.Drawing.Size(100, 100);
            this.ataThumbPage.Location = new System.Drawing.Point(0, 1);
            this.ataThumbPage.Name = "ataThumbPage";
            this.ataThumbPage.Margins = new Atalasoft.Imaging.WinControls.Margin(4, 4, 4, 4);
            this.ataThumbPage.BackColor = System.Drawing.SystemColors.Window;
            this.ataThumbPage.DragSelectionColor = System.Drawing.Color.Red;
            this.ataThumbPage.ForeColor = System.Drawing.SystemColors.WindowText;
            this.ataThumbPage.HighlightBackgroundColor = System.Drawing.SystemColors.Highlight;
            this.ataThumbPage.HighlightTextColor = System.Drawing.SystemColors.HighlightText;
            this.ataThumbPage.LoadErrorMessage = "";
            this.ataThumbPage.Size = new System.Drawing.Size(125, 552);
            this.ataThumbPage.TabIndex = 1;
            this.ataThumbPage.ThumbnailBackground = null;
            this.ataThumbPage.Click += new System.EventHandler(ataThumbPage_Click);
            //
            // ataAnno
            //
            this.ataAnno.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top |
                        System.Windows.Forms.AnchorStyles.Bottom |
                        System.Windows.Forms.AnchorStyles.Left) |
                       System.Windows.Forms.AnchorStyles.Right))));
            this.ataAnno.AntialiasDisplay = Atalasoft.Imaging.WinControls.AntialiasDisplayMode.ScaleToGray;
            this.ataAnno.DefaultSecurity = null;
            this.ataAnno.DisplayProfile = null;
            this.ataAnno.Magnifier.BackColor = System.Drawing.Color.White;
            this.ataAnno.Magnifier.BorderColor = System.Drawing.Color.Black;
            this.ataAnno.Magnifier.Size = new System.Drawing.Size(100, 100);
            this.ataAnno.Name = "ataAnno";
            this.ataAnno.OutputProfile = null;
            this.ataAnno.RotationSnapInterval = 0;
            this.ataAnno.RotationSnapThreshold = 0;
            this.ataAnno.Selection = null;
            this.ataAnno.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.Default;
            this.ataAnno.ToolTip = null;
            this.ataAnno.UndoManager.Levels = 0;
            this.ataAnno.Location = new System.Drawing.Point(125, 0);
            this.ataAnno.Size = new System.Drawing.Size(488, 552);
            this.ataAnno.TabIndex = 2;
            this.ataAnno.KeyDown += new System.Windows.Forms.KeyEventHandler(this.ataAnno_KeyDown);
            this.ataAnno.KeyUp += new System.Windows.Forms.KeyEventHandler(this.ataAnno_KeyUp);
            this.ataAnno.MouseWheel += new System.Windows.Forms.MouseEventHandler(this.ataAnno_MouseWheel);
            //
            // SimpleViewer
            //
            this.Controls.Add(this.ataAnno);
            this.Controls.Add(this.ataThumbPage);
            this.Name = "SimpleViewer";
            this.Size = new System.Drawing.Size(620, 555);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SimpleViewer_KeyDown);
            this.KeyUp += new System.Windows.Forms.KeyEventHandler(this.SimpleViewer_KeyUp);
            this.MouseLeave += new System.EventHandler(this.SimpleViewer_MouseLeave);
            this.ResumeLayout(false);
        }
        
        #endregion

        private Atalasoft.Imaging.WinControls.ThumbnailView ataThumbPage;
        private Atalasoft.Annotate.UI.AnnotateViewer ataAnno;

    }
}
