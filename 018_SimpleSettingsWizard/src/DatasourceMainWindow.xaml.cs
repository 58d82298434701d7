/*
 * Hosts a four-step wizard that edits one shared DatasourceSettings object and copies its result
 * onto this window's properties when the wizard asks to close. The first page picks a source type,
 * and that choice decides which of the SQL, file and DSN pages are skipped. Callers read
 * IsCancelled, SourceType, Source and Table after the window closes.
 */
using Simple.ControlLibrary.Wizard;
using Simple.ControlLibrary.Wizard.Models;
using Simple.ControlLibrary.Wizard.Views;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;

namespace Simple.Settings.Wizard;

/// <summary>
/// Interaction logic for DatasourceMainWindow.xaml
/// </summary>
public partial class DatasourceMainWindow : Window
{
	#region Properties

	public bool IsCancelled { get; private set; }

	public string Source { get; private set; } = string.Empty;

	public string Table { get; private set; } = string.Empty;

	public DatasourceType SourceType { get; set; }

	#endregion Properties

	#region Constructors

	public DatasourceMainWindow(bool AutofillConfig = false)
	{
		InitializeComponent();

		var wizardHost = new WizardViewModel<DatasourceSettings>();
		// With AutofillConfig set, ShowDefault is false, so the first page does not offer
		// DefaultSettings as a choice.
		if (AutofillConfig)
			wizardHost.BusinessObject.ShowDefault = false;
		else
			wizardHost.BusinessObject.ShowDefault = true;
		var wizards = new List<CompleteStep<DatasourceSettings>>();
		var sourceType = new DatasourcePage1VM(wizardHost.BusinessObject);
		// Reading WizardTypes builds the options here, after ShowDefault is set; building them
		// earlier would miss that flag.
		var _ = sourceType.WizardTypes; // create our option list
		var typeStep = new CompleteStep<DatasourceSettings>()
		{
			ViewModel = sourceType,
			ViewType = typeof(DatasourcePage1)
		};

		wizards.Add(typeStep);

		// these are access it the new source type dropdown sets the values
		var wizView = new DatasourceSqlVM(wizardHost.BusinessObject);

		var sqlStep =
			new CompleteStep<DatasourceSettings>()
			{
				ViewModel = wizView,
				ViewType = typeof(DatasourceSql)
			};
		wizards.Add(sqlStep);

		var wizView2 = new DatasourceAccessVM(wizardHost.BusinessObject);
		var accessStep =
			new CompleteStep<DatasourceSettings>()
			{
				ViewModel = wizView2,
				ViewType = typeof(DatasourceAccess)
			};
		wizards.Add(accessStep);

		var wizView3 = new DatasourceDsnVM(wizardHost.BusinessObject);

		var dsnStep =
			new CompleteStep<DatasourceSettings>()
			{
				ViewModel = wizView3,
				ViewType = typeof(DatasourceDsn)
			};
		wizards.Add(dsnStep);

		// Steps run in list order: type page, then SQL, file and DSN pages, all sharing the same
		// business object.
		wizardHost.ProvideSteps(wizards);

		wizardHost.RequestClose += ExitWizard;

		var wizardView = new WizardView
		{
			DataContext = wizardHost,
			Width = 640,
			Height = 480
		};
		// this.wizardHost is the container named in XAML, not the local view model of the same
		// name.
		this.wizardHost.Children.Add(wizardView);

		try
		{
			// The icon is set only when logo.ico exists beside the executable; any load error
			// keeps the default icon.
			if (System.IO.File.Exists(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico")))
			{
				var uri = new Uri(@System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logo.ico"));
				this.Icon = BitmapFrame.Create(uri);
			}
		}
		catch
		{
			// no ICON
		}
	}

	#endregion Constructors

	#region Methods

	public void ExitWizard(object sender, EventArgs e)
	{
		var w = (WizardViewModel<DatasourceSettings>)sender;
		if (w.BusinessObject != null)
		{
			this.SourceType = w.BusinessObject.SourceType;

		}

		// On cancel, Source and Table keep their empty defaults; with DefaultSettings chosen they
		// also stay empty, though SourceType is still recorded.
		if (w.Canceled)
		{
			IsCancelled = true;
		}
		else if (w.BusinessObject.SourceType != DatasourceType.DefaultSettings)
		{
			this.Table = w.BusinessObject.Table;
			this.Source = w.BusinessObject.Source;
		}

		Close();
	}

	#endregion Methods
}
