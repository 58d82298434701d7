/*
 * Supplies the wizard's download step and a window that fetches a product's setup executable and
 * runs it. The window is constructed with a product value that picks a URL, name and image. On
 * load it creates a second DownloadManager instance as its DataContext and copies the name and
 * image onto it, so the bound properties and all download state (client, stopwatch, file path)
 * live on that inner instance. The command button's caption doubles as the state: Download starts
 * an asynchronous fetch into a temp folder and Cancel stops it. Progress events update the
 * percentage and speed, and a successful completion launches the file on a background worker.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows;
using Simple.ControlLibrary.Wizard.Models;

namespace Simple.Wizard
{
  /// <summary>
  /// Wizard Step
  /// </summary>
  public class WizardDownloadVM : WizardStepViewModelBase<UserSettings>
  {
    public WizardDownloadVM(UserSettings u)
      : base(u)
    {
    }
    public override string DisplayName
    {
      get { return "Download Setup File"; }
    }

    /// <summary>
    /// Only forwards to the base notification and adds no behaviour of its own.
    /// </summary>
    protected override void OnPropertyChanged(string propertyName)
    {
      base.OnPropertyChanged(propertyName);
    }

    /// <summary>
    /// Reports the step as valid whatever the settings hold.
    /// </summary>
    public override bool IsValid()
    {
      return true;
    }

  }

  /// <summary>
  /// The download step's page: the settings file URL, its download and its state.
  /// </summary>
  public partial class WizardDownload : System.Windows.Controls.UserControl
  {
    public WizardDownload()
    {
      InitializeComponent();
    }
  }

  /// <summary>
  /// Interaction logic for DownloadManager.xaml
  /// </summary>
  public partial class DownloadManager : Window, INotifyPropertyChanged
  {
    /// <summary>
    /// Inner instance created in Window_Loaded and bound as DataContext; the buttons act on it, not
    /// on this window's own properties.
    /// </summary>
    private DownloadManager dm;
    private Uri productImage;
    private WebClient wc;
    private String fileDownload = String.Empty;
    private String productName = String.Empty;
    private Stopwatch sw;
    /// <summary>
    /// Download target folder, resolved when the instance is constructed; DownloadFile creates it
    /// before saving.
    /// </summary>
    String tempFolder = FileFunctions.Folders.TempFolderPath("Northwind Tools");
    string filePath = String.Empty;
    private BackgroundWorker bgw;

    public DownloadManager()
    {
      this.InitializeComponent();
    }

    /// <summary>
    /// A product with no case leaves fileDownload empty, and then the Download button does nothing.
    /// </summary>
    public DownloadManager(SimpleProduct SP)
    {
      this.InitializeComponent();
      switch (SP)
      {
        case SimpleProduct.SimpleEndex:
          SetDownloadFields
              ("http://downloads.example/JalnoNix7.exe",
              "JalnoNix", new Uri("pack://application:,,,/Images/JalnoNix.png"));
          break;
        case SimpleProduct.SimpleExport:
          SetDownloadFields
            ("http://downloads.example/SimpleExport1.exe",
            "SimpleExport", new Uri("pack://application:,,,/Images/SimpleExport.png"));
          break;
        case SimpleProduct.SimpleSend:
          SetDownloadFields
            ("http://downloads.example/SimpleSend3.exe",
            "SimpleSend", new Uri("pack://application:,,,/Images/SimpleSend.png"));
          break;
        case SimpleProduct.SimpleView:
          SetDownloadFields
            ("http://downloads.example/Download/SimpleQC5.exe",
            "SimpleView", new Uri("pack://application:,,,/Images/SimpleView.png"));
          break;
        case SimpleProduct.SimpleCoversheet:
          SetDownloadFields
            ("http://downloads.example/SimpleCoversheet3.exe",
            "SimpleCoversheet", new Uri("pack://application:,,,/Images/SimpleCoversheet.png"));
          break;
        case SimpleProduct.SimpleQB:
          SetDownloadFields
            ("http://downloads.example/SimpleQB2.exe",
            "SimpleQB", new Uri("pack://application:,,,/Images/SimpleQB.png"));
          break;
        default:
          break;
      }
    }

    private void SetDownloadFields(string FileURL, string ProductName, Uri ProductImage)
    {
      this.fileDownload = FileURL;
      this.productName = ProductName;
      this.productImage = ProductImage;
    }

    /// <summary>
    /// The caption is the state. With Download, it starts a fetch of this window's URL on dm and
    /// flips to Cancel. With Cancel, it stops the fetch and flips back. Any other caption does
    /// nothing.
    /// </summary>
    private void buttonCommand_Click(object sender, RoutedEventArgs e)
    {

      switch (dm.ButtonContent)
      {
        case "Download":
          if (fileDownload.Length == 0)
            return;
          else
          {
            dm.DownloadFile(fileDownload);
            dm.ButtonContent = "Cancel";
          }
          break;
        case "Cancel":
          dm.DownloadCancel();
          dm.ButtonContent = "Download";
          break;
        default:
          break;
      }
    }

    /// <summary>
    /// Runs after the constructor's SetDownloadFields, so the chosen name and image are copied onto
    /// dm; the URL stays on this window and is passed in at click time.
    /// </summary>
    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
      dm = new DownloadManager();
      this.DataContext = dm;
      dm.ButtonContent = "Download";
      dm.ProductName = productName;
      dm.ProductImage = productImage;
    }

    private String _buttonContent = "Download";
    private String _productName = String.Empty;
    private Uri _productImage;
    private String _status = String.Empty;
    private String _downloadSpeed = String.Empty;
    private int _downloadProgress;

    /// <summary>
    /// Each setter below raises PropertyChanged only when the value changes, so assigning the same
    /// caption or status again causes no binding update.
    /// </summary>
    public String ButtonContent
    {
      get { return _buttonContent; }
      set
      {
        if (_buttonContent != value)
        {
          _buttonContent = value;
          OnPropertyChanged(new PropertyChangedEventArgs("ButtonContent"));
        }
      }
    }

    public String ProductName
    {
      get { return _productName; }
      set
      {
        if (_productName != value)
        {
          _productName = value;
          OnPropertyChanged(new PropertyChangedEventArgs("ProductName"));
        }
      }
    }

    public Uri ProductImage
    {
      get { return _productImage; }
      set
      {
        if (_productImage != value)
        {
          _productImage = value;
          OnPropertyChanged(new PropertyChangedEventArgs("ProductImage"));
        }
      }
    }

    public String Status
    {
      get { return _status; }
      set
      {
        if (_status != value)
        {
          _status = value;
          OnPropertyChanged(new PropertyChangedEventArgs("Status"));
        }
      }
    }

    public String DownloadSpeed
    {
      get { return _downloadSpeed; }
      set
      {
        if (_downloadSpeed != value)
        {
          _downloadSpeed = value;
          OnPropertyChanged(new PropertyChangedEventArgs("DownloadSpeed"));
        }
      }
    }

    public Int32 DownloadProgress
    {
      get { return _downloadProgress; }
      set
      {
        if (_downloadProgress != value)
        {
          _downloadProgress = value;
          OnPropertyChanged(new PropertyChangedEventArgs("DownloadProgress"));
        }
      }
    }

    public void DownloadFile(String fileUrl)
    {
      // Saves under the URL's last segment: a URL ending in /SimpleSend3.exe gives
      // tempFolder\SimpleSend3.exe, the path that RunSetup and the cancel cleanup later use.
      this.filePath = Path.Combine(tempFolder, Path.GetFileName(fileUrl));
      FileFunctions.Folders.CreateAnyFolder(tempFolder);
      using (WebClient wc = new WebClient())
      {
        this.Status = "Downloading";
        sw = new Stopwatch();
        // Kept in the field so DownloadCancel can reach the running client.
        this.wc = wc;
        wc.DownloadFileCompleted += new AsyncCompletedEventHandler(wc_DownloadFileCompleted);
        wc.DownloadProgressChanged += new DownloadProgressChangedEventHandler(wc_DownloadProgressChanged);
        // Started just before the request, so the speed is measured from the start of the
        // transfer.
        sw.Start();
        wc.DownloadFileAsync(new System.Uri(fileUrl), filePath);
      }
    }

    public void DownloadCancel()
    {
      // Cancels only when a client exists and is busy; the speed text is cleared either way.
      if (wc != null && wc.IsBusy)
        wc.CancelAsync();
      this.DownloadSpeed = String.Empty;
    }

    private void wc_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
    {
      this.DownloadProgress = e.ProgressPercentage;
      if (sw != null)
      {
        // Bytes received over elapsed seconds, in KiB: 2,097,152 bytes after 4 s gives 2048 / 4 =
        // 512.0 kb/s.
        var kilobytesPerSecond = ((System.Convert.ToDouble(e.BytesReceived) / 1024) / sw.Elapsed.TotalSeconds).ToString("0.0") + " kb/s";
        this.DownloadSpeed = kilobytesPerSecond;
      }
    }

    private void wc_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
    {
      // Resets the button and progress first so the page is ready for another attempt, then takes
      // the status from the outcome.
      this.ButtonContent = "Download";
      this.DownloadProgress = 0;
      this.Status = e.Error == null ? "Completed" : e.Error.Message;
      this.DownloadSpeed = String.Empty;
      // install the file
      if (!e.Cancelled && e.Error == null)
        RunSetup();
      // Cancellation overrides the status set above and removes the partial file; a failed delete
      // is ignored.
      if (e.Cancelled)
      {
        this.Status = "Cancelled";
        try
        {
          // delete the partial download
          if (File.Exists(filePath))
            File.Delete(filePath);
        }
        catch
        {
        }
      }
    }

    /// <summary>
    /// Run the downloaded setup
    /// </summary>
    private void RunSetup()
    {
      if (File.Exists(filePath))
      {
        // The setup process is started and waited on inside the worker rather than on the UI
        // thread; any exception from starting it is caught, and the status then simply clears.
        bgw = new BackgroundWorker();
        bgw.WorkerSupportsCancellation = true;
        bgw.DoWork += ((object o, DoWorkEventArgs ea) =>
        {
          if (File.Exists(filePath))
          {
            try
            {
              this.Status = "Installing";
              Process p = new Process();
              p.StartInfo.FileName = filePath;
              p.StartInfo.Arguments = String.Empty;
              p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
              p.Start();
              p.WaitForExit();
              p.Close();
            }
            catch { }
          }
        });
        // Clears the Installing status once the worker finishes, whether or not the process ran.
        bgw.RunWorkerCompleted += ((object o, RunWorkerCompletedEventArgs ea) =>
        {
          this.Status = String.Empty;
        });
        bgw.RunWorkerAsync();
      }
    }

    

    public event PropertyChangedEventHandler PropertyChanged;
    protected virtual void OnPropertyChanged(PropertyChangedEventArgs e)
    {
      // Raises the event only when a listener is attached.
      if (this.PropertyChanged != null)
        this.PropertyChanged(this, e);
    }
    
    //Close the Window
    private void buttonClose_Click(object sender, RoutedEventArgs e)
    {
      CleanUp();
      this.Close();
    }

    private void CleanUp()
    {
      // Cancels dm's download and detaches the bindings before the window closes.
      if (wc != null)
        wc = null;
      if (dm != null)
      {
        dm.DownloadCancel();
        dm = null;
      }
      this.DataContext = null;      
    }
  }
}
