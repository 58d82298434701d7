/*
 * Hosts an image-browsing editor control that plugs one shared BrowserData object, taken from
 * ViewModel.ViewModel.bd, into its child panes and routes standard application and navigation
 * commands to that object's handlers. Properties such as Image and PageNumber forward to bd, keep
 * a copy in dependency properties, and raise PropertyChanged through an extension that reads the
 * property name from a lambda. The docking layout is read from an XML file when the control loads
 * and written back when it unloads. Loaded also sets a flag once the dispatcher is idle, and the
 * Image setter waits on that flag.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Linq.Expressions;
using Simple.ImageControls.FileModel;
using System.Windows.Threading;
using System.ComponentModel;
using System.Threading;

namespace Simple.ImageControls
{
	public static class NotificationExtensions
	{
		/// <summary>
		/// Raises PropertyChanged for the property named by a lambda such as () =&gt; Image. A body
		/// wrapped in a UnaryExpression (a Convert node when a value is boxed to object) is
		/// unwrapped to reach the member access. Each subscriber in the invocation list is then
		/// called through DynamicInvoke with the resolved sender.
		/// </summary>
		public static void Notify(
			this PropertyChangedEventHandler eventHandler,
			Expression<Func<object>> expression)
		{
			// With no subscribers the expression is never inspected.
			if (eventHandler == null)
				return;

			var lambda = expression as LambdaExpression;
			MemberExpression memberExpression;
			if (lambda.Body is UnaryExpression)
			{
				var unaryExpression = lambda.Body as UnaryExpression;
				memberExpression = unaryExpression.Operand as MemberExpression;
			}
			else
			{
				memberExpression = lambda.Body as MemberExpression;
			}

			var constantExpression = memberExpression.Expression as ConstantExpression;
			// For () => Image written inside an instance member, the owner is a constant holding
			// this, so that constant becomes the sender; any other owner expression is compiled
			// and invoked to get it.
			var sender = constantExpression != null
				? constantExpression.Value
				: System.Linq.Expressions.Expression.Lambda(memberExpression.Expression).Compile().DynamicInvoke();
			// The member's Name becomes the event argument, e.g. "sPageNumber".
			var propertyInfo = memberExpression.Member as System.Reflection.PropertyInfo;

			foreach (var @delegate in eventHandler.GetInvocationList())
			{
				@delegate.DynamicInvoke(sender, new PropertyChangedEventArgs(propertyInfo.Name));
			}
		}
	}
	
	public static class DependencyPropertyStatics
	{
		/// <summary>
		/// Registers a dependency property of type T whose default is default(T), so 0 for int and
		/// null for string. Bindings are two-way by default, so XAML bindings write back without
		/// setting Mode.
		/// </summary>
		public static DependencyProperty Register<T>(string InPropName, Type InOwningClass)
		{
			return DependencyProperty.Register(InPropName, typeof(T), InOwningClass,
												new FrameworkPropertyMetadata(default(T), FrameworkPropertyMetadataOptions.BindsTwoWayByDefault));
		}
	}
	
	public partial class ImageEditor : UserControl, INotifyPropertyChanged
	{
		public static readonly DependencyProperty ImageProperty = DependencyPropertyStatics.Register<string>("Image", typeof(ImageEditor));

		public static DependencyProperty PageNumberProperty = DependencyPropertyStatics.Register<int>("PageNumber", typeof(ImageEditor));
		public static DependencyProperty ImageWidthProperty = DependencyPropertyStatics.Register<int>("ImageWidth", typeof(ImageEditor));
		public static DependencyProperty ImageHeightProperty = DependencyPropertyStatics.Register<int>("ImageHeight", typeof(ImageEditor));

		public static DependencyProperty MouseXProperty = DependencyPropertyStatics.Register<int>("MouseX", typeof(ImageEditor));
		public static DependencyProperty MouseYProperty = DependencyPropertyStatics.Register<int>("MouseY", typeof(ImageEditor));
		public static DependencyProperty MousePosProperty = DependencyPropertyStatics.Register<string>("MousePos", typeof(ImageEditor));

		/// <summary>
		/// Shared browser state handed to every pane and used by every command binding; the
		/// constructor takes it from the view model.
		/// </summary>
		public BrowserData bd;		
		
		/// <summary>
		/// Text of the last accepted page number, used by sPageNumber to fall back when new text
		/// does not parse.
		/// </summary>
		private string _PageNumber = "0";

		private DirectoryInfo _AppDataFolder = new DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\RenraNix");
		/// <summary>
		/// Both layout paths can be replaced through SetWindowLayouts.
		/// </summary>
		private string _WindowLayout = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\RenraNix\JalnoNix\WindowLayout.xml";
		private string _WindowLayoutDefault = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\RenraNix\JalnoNix\DefaultLayout.xml";

		/// <summary>
		/// Set only after Loaded has run and the dispatcher has reached idle priority.
		/// </summary>
		private bool _ControlLoaded;

		public ImageEditor()
		{
			InitializeComponent();

			// Lets XAML bindings resolve against this control's own properties.
			DataContext = this;
			
			bd = ViewModel.ViewModel.bd;
			bd.EnableAllFeatures = true;
			
			imageView.SetDataObject(bd);
			// Gives the browser data a reference back to this editor.
			bd.imgEdit = this;
			thumbFolder.SetDataObject(bd);
			thumbPage.SetDataObject(bd);
			spProcess.SetDataObject(bd);
			folderTree.SetDataObject(bd);
			fileList.SetDataObject(bd);
			// Menu layout events map to load, save and reset of the docking layout.
			Menu.OpenLayout += (s, e) => LoadLayout();
			Menu.SaveLayout += (s, e) => SaveLayout();
			Menu.DefaultLayout += (s, e) => ResetLayout();
			Menu.SetDataObject(bd);

			CommandBinding cmdCopy = new CommandBinding(ApplicationCommands.Copy, bd.CopyCommand, bd.CopyCommandEnabled);
			// Copy is registered at class level for every Window and every ImageEditor, while the
			// bindings below are added only to this instance.
			CommandManager.RegisterClassCommandBinding(typeof(System.Windows.Window), cmdCopy);
			CommandManager.RegisterClassCommandBinding(typeof(ImageEditor), cmdCopy);
			//add command to this class
			CommandBinding cmdCut = new CommandBinding(ApplicationCommands.Cut, bd.CutCommand, bd.CopyCommandEnabled);
			this.CommandBindings.Add(cmdCut);

			CommandBinding cmdPaste = new CommandBinding(ApplicationCommands.Paste, bd.PasteCommand, bd.PasteCommandEnabled);
			this.CommandBindings.Add(cmdPaste);

			CommandBinding cmdPrint = new CommandBinding(ApplicationCommands.Print, bd.PrintCommand, bd.ImageDisplayCommandEnabled);
			this.CommandBindings.Add(cmdPrint);
			
			CommandBinding cmdSave = new CommandBinding(ApplicationCommands.Save, bd.SaveCommand, bd.SaveCommandEnabled);
			this.CommandBindings.Add(cmdSave);

			CommandBinding cmdOpen = new CommandBinding(ApplicationCommands.Open, bd.OpenCommand, bd.ImageDisplayCommandEnabled);
			this.CommandBindings.Add(cmdOpen);

			CommandBinding cmdDelete = new CommandBinding(ApplicationCommands.Delete, bd.DeleteCommand, bd.DeleteCommandEnabled);
			this.CommandBindings.Add(cmdDelete);

			CommandBinding cmdHelp = new CommandBinding(ApplicationCommands.Help, bd.HelpCommand, bd.CommandAlwaysEnabled);
			this.CommandBindings.Add(cmdHelp);

			CommandBinding cmdUndo = new CommandBinding(ApplicationCommands.Undo, bd.UndoCommand, bd.UndoCommandEnabled);
			this.CommandBindings.Add(cmdUndo);

			CommandBinding cmdRedo = new CommandBinding(ApplicationCommands.Redo, bd.RedoCommand, bd.RedoCommandEnabled);
			this.CommandBindings.Add(cmdRedo);
						
			CommandBinding cmdSearch = new CommandBinding(ApplicationCommands.Find, bd.SearchCommand, bd.SearchCommandEnabled);
			this.CommandBindings.Add(cmdSearch);

			CommandBinding cmdBrowse_Back = new CommandBinding(NavigationCommands.BrowseBack, bd.BackCommand, bd.BackCommandEnabled);
			this.CommandBindings.Add(cmdBrowse_Back);
			CommandBinding cmdBrowse_Forward = new CommandBinding(NavigationCommands.BrowseForward, bd.ForwardCommand, bd.ForwardCommandEnabled);
			this.CommandBindings.Add(cmdBrowse_Forward);
			
			CommandBinding cmdExit = new CommandBinding(ApplicationCommands.Close, bd.Exit, bd.CommandAlwaysEnabled);
			this.CommandBindings.Add(cmdExit);
			
			CommandBinding cmdSelectAll = new CommandBinding(ApplicationCommands.SelectAll, bd.SelectAllCommand, bd.CommandAlwaysEnabled);
			this.CommandBindings.Add(cmdSelectAll);

			// Runs the settings Upgrade once, then clears the flag and saves it so the upgrade is
			// not repeated on later starts.
			if (Simple.ImageControls.Properties.Settings.Default.UpgradeRequired)
			{
				Simple.ImageControls.Properties.Settings.Default.Upgrade();
				Simple.ImageControls.Properties.Settings.Default.UpgradeRequired = false;
				Simple.ImageControls.Properties.Settings.Default.Save();
			}
			
			// Restores the ribbon state and render resolution from saved settings.
			Menu.MinimizeRibbon = Simple.ImageControls.Properties.Settings.Default.MinimizeRibbon;
			bd.RenderResolution = Simple.ImageControls.Properties.Settings.Default.RenderResolution;

		}

		public event PropertyChangedEventHandler PropertyChanged;
		
		public string Image
		{
			get { return bd.DisplayFile; }
			set
			{
				try
				{
					// Blocks the calling thread for up to 40 × 50 ms = 2 s while the control
					// finishes loading.
					for (int i = 0; !_ControlLoaded && (i < 40); i++)
					{
						Thread.Sleep(50);
					}

					// Only an existing file or an empty value is accepted; any other path is
					// ignored without notice.
					if ((File.Exists(value)) || (string.IsNullOrEmpty(value)))
					{
						SetValue(ImageProperty, value);
						
						// The folder is set before the file. Both updates go through
						// Dispatcher.Invoke at ApplicationIdle, which waits until the dispatcher
						// runs them.
						if (bd.DisplayFolder != Simple.FileFunctions.Files.GetFileFolder(value))
						{
							//Set folder first
							Dispatcher.Invoke(DispatcherPriority.ApplicationIdle, new Action(() =>
							{
								// An empty value leaves the current folder unchanged.
								if (!string.IsNullOrEmpty(value))
								{
									bd.DisplayFolder = Simple.FileFunctions.Files.GetFileFolder(value);
								}
							})
							);
						}

						if (bd.DisplayFile != value)
						{
							//Then set file
							Dispatcher.Invoke(DispatcherPriority.ApplicationIdle, new Action(() =>
							{
								bd.DisplayFile = value;
								// Subscribers are notified only after bd.DisplayFile holds the new
								// value.
								PropertyChanged.Notify(() => Image);
							})
							);
						}
					}
				}
				catch
				{ }
			}
		}

		/// <summary>
		/// The empty string passes the Image setter's check but keeps the folder, so the folder is
		/// cleared here only on request.
		/// </summary>
		public void ClearDisplay(bool ClearFolder)
		{
			Image = "";
			if (ClearFolder)
			{
				bd.DisplayFolder = "";
			}
		}

		public bool PageThumbsVisible
		{
			get
			{
				// Counts as visible only when the pane is neither hidden nor auto-hidden and WPF
				// reports it visible.
				if (thumbPagePane.IsHidden || thumbPagePane.IsAutoHidden || !thumbPagePane.IsVisible)
				{
					return false;
				}

				return true;
			}
		}
		public bool FolderThumbsVisible
		{
			get
			{
				if (thumbFolderPane.IsHidden || thumbFolderPane.IsAutoHidden || !thumbFolderPane.IsVisible)
				{
					return false;
				}

				return true;
			}
		}

		public int PageCount
		{
			get { return bd.PageCount; }
		}

		/// <summary>
		/// Text front end for PageNumber. Example: with _PageNumber "3", the input "abc" fails to
		/// parse, so "3" is parsed again and PageNumber is set to 3. That value is unchanged, yet
		/// the sPageNumber notification still fires, so the bound text goes back to "3".
		/// </summary>
		public string sPageNumber
		{
			get { return _PageNumber; }
			set
			{
				if (value != _PageNumber)
				{
					int result = 0;
					if (int.TryParse(value, out result))
					{
						PageNumber = result;
					}
					else
					{
						if (int.TryParse(_PageNumber, out result))
						{
							PageNumber = result;
						}
					}
				}
			}
		}

		public int PageNumber
		{
			get { return bd.PageNumber; }
			set
			{
				// Accepts only 1..PageCount and a value different from the stored dependency
				// value. With PageCount 5, a value of 7 is rejected, but sPageNumber is still
				// notified.
				if ((value != (int)GetValue(PageNumberProperty)) && ((value > 0) && (value <= PageCount)))
				{
					bd.PageNumber = value;
					SetValue(PageNumberProperty, value);
					_PageNumber = value.ToString();
				}
				PropertyChanged.Notify(() => sPageNumber);
			}
		}

		public int ImageWidth
		{
			get { return (int)GetValue(ImageWidthProperty); }
			set { SetValue(ImageWidthProperty, value); }
		}

		public int ImageHeight
		{
			get { return (int)GetValue(ImageHeightProperty); }
			set { SetValue(ImageHeightProperty, value); }
		}

		public int MouseX
		{
			get { return (int)GetValue(MouseXProperty); }
			set
			{
				SetValue(MouseXProperty, value);
				// MousePos is rebuilt from both coordinates, so X=10 with Y=20 gives "10,20".
				MousePos = string.Format("{0},{1}", MouseX, MouseY);
			}
		}
		public int MouseY
		{
			get { return (int)GetValue(MouseYProperty); }
			set
			{
				SetValue(MouseYProperty, value);
				MousePos = string.Format("{0},{1}", MouseX, MouseY);
			}
		}
		public string MousePos
		{
			get { return (string)GetValue(MousePosProperty); }
			set { SetValue(MousePosProperty, value); }
		}

		#region Window layout
		private void OnLayoutRootPropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			var currentContent = ((Xceed.Wpf.AvalonDock.Layout.LayoutRoot)sender).ActiveContent;
		}

		/// <summary>
		/// Call before the control loads so the first LoadLayout uses these paths.
		/// </summary>
		public void SetWindowLayouts(string curLayout, string defaultLayout)
		{
			_WindowLayout = curLayout;
			_WindowLayoutDefault = defaultLayout;
		}

		/// <summary>
		/// Picks the file as follows: empty uses the current layout, or the default layout when
		/// that file is missing; "default" in any letter case uses the default path; any other
		/// value is used as given. A missing file loads nothing, and exceptions are swallowed.
		/// </summary>
		public void LoadLayout(string fileName = "")
		{
			try
			{
				// Ensures the application data folder exists before any layout is read.
				Simple.FileFunctions.Folders.CreateAnyFolder(_AppDataFolder.FullName);

				if (string.IsNullOrEmpty(fileName))
				{
					fileName = _WindowLayout;
					if (!File.Exists(fileName))
					{
						fileName = _WindowLayoutDefault;
					}
				}
				else 
				{
					if (fileName.ToLower() == "default")
					{
						fileName = _WindowLayoutDefault;
					}
				}

				if (File.Exists(fileName))
				{
					var serializer = new Xceed.Wpf.AvalonDock.Layout.Serialization.XmlLayoutSerializer(dockManager);
					using (var stream = new StreamReader(fileName))
						serializer.Deserialize(stream);
				}
			}
			catch
			{
			}
		}

		public void ResetLayout()
		{
			LoadLayout(_WindowLayoutDefault);
		}

		/// <summary>
		/// Saves the ribbon's minimized state to settings first, then creates the target folder and
		/// serializes the dock layout. Errors are passed to bd.HandleErr instead of being thrown.
		/// </summary>
		public void SaveLayout(string fileName = "")
		{
			try
			{
				Simple.ImageControls.Properties.Settings.Default.MinimizeRibbon = Menu.Ribbon.IsMinimized;
				Simple.ImageControls.Properties.Settings.Default.Save();

				if (string.IsNullOrEmpty(fileName))
				{
					fileName = _WindowLayout;
				}

				Simple.FileFunctions.Folders.CreateAnyFolder(Simple.FileFunctions.Files.GetFileFolder(fileName));

				var serializer = new Xceed.Wpf.AvalonDock.Layout.Serialization.XmlLayoutSerializer(dockManager);
				using (var stream = new StreamWriter(fileName))
					serializer.Serialize(stream);
			}
			catch (Exception ex)
			{
				bd.HandleErr(ex, true, "Save Layout");
			}
		}
		#endregion

		private void dockManager_DocumentClosing(object sender, Xceed.Wpf.AvalonDock.DocumentClosingEventArgs e)
		{
			// Cancelling every close request keeps document panes from being closed.
			e.Cancel = true;
		}

		private void UserControl_Loaded(object sender, RoutedEventArgs e)
		{
			// The layout is applied before the loaded flag is set, so the waiting Image setter
			// continues only after both this step and an idle dispatcher pass.
			LoadLayout();
			Dispatcher.Invoke(DispatcherPriority.ApplicationIdle, new Action(() =>
			{
				_ControlLoaded = true;
			})
			);
		}

		private void UserControl_Unloaded(object sender, RoutedEventArgs e)
		{
			// Persists the layout and ribbon state each time the control unloads.
			SaveLayout();
		}
	}
}
