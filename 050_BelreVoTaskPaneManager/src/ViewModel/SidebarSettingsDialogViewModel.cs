using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Manager.Settings;
using BelreVo.TaskPane.Popout;
using BelreVo.Utilities.Atlas;
using System;
using System.Globalization;
using System.Windows.Input;

namespace BelreVo.TaskPane.Manager.ViewModel
{
	/// <summary>
	/// MVVM Sidebar View Model that is used as the DataContext
	/// for the SidebarSettingsWindow object.
	/// </summary>
	public class SidebarSettingsDialogViewModel : ViewModelBase
	{
		private readonly BelreVo.Utilities.Atlas.Settings.IAtlasSettingsClient _settingsClient;

		/// <summary>
		/// Built once per process and shared by all dialogs; a failed construction is logged and
		/// cached as null, and callers then fall back to defaults.
		/// </summary>
		private static readonly System.Lazy<IPaneOrderSettings> _paneOrderSettings = new System.Lazy<IPaneOrderSettings>(() =>
		{
			try
			{
				return new PaneOrderSettings();
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
				return null;
			}
		});

		private static IPaneOrderSettings PaneOrderSettings => _paneOrderSettings.Value;

		private bool _allowDragAndDropTabs;
		private readonly bool _isInHouse = AtlasProductValidity.IsInhouseUser;
		private ICommand _setFocusColor;
		private ICommand _okCommand;
		private ICommand _clearPopStateCommand;


		/// <summary>
		/// Initializes a new instance of the SidebarSettingsViewModel class.
		/// </summary>
		public SidebarSettingsDialogViewModel()
		{
			// Drag and drop defaults to allowed when the tab order settings could not be created.
			AllowDragAndDropTabs = PaneOrderSettings?.GetAllowDragAndDropTabsSetting() ?? true;
			CultureInfo currentCulture = SidebarSettings.Language;
			Language = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.LanguageSetting.Value);
			Mode = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.Mode.Value);
			// Changing mode rebuilds the DataNA combo, so this handler has to be attached before
			// the user can change the mode.
			Mode.SelectedComboBoxIndexChanged += Mode_PropertyChanged;
			DataNA = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.DataNA.Value);
			//All values should be set after DataNA 
			//because DataNA comboBox and the value of editbox are logical dependant
			DataNACustomString = SidebarSettings.DataNACustomString.Value;
			IsDataNACustomized = DataNAType.Custom == SidebarSettings.DataNA.Value;
			// Outside Insert mode the Custom entry is removed from the DataNA choices.
			UpdateDataNAComboItems(Mode.SelectedComboBoxIndex != (int)ModeType.EqFds); // remove when this is not Insert mode
			DataPreview = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.DataPreview.Value);
			PowerPointDataPreview =
				new ComboBoxSettingViewModel(currentCulture, SidebarSettings.PowerPointDataPreview.Value);
			DateFormat = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.DateFormat.Value);
			DecimalFormat = new ComboBoxSettingViewModel(currentCulture, BoolDisplayMode.OnOffMode,
				SidebarSettings.DecimalFormat.Value);
			ListSyntaxView = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.ListSyntaxView.Value);
			TopFormulaGroup = new ComboBoxSettingViewModel(currentCulture, SidebarSettings.TopFormulaGroup.Value);
			FocusColor = new ColorSelectorViewModel(PowerPointSidebarSettings.SelectorHighlightColor.Value);
		}

		public bool AllowDragAndDropTabs
		{
			get => _allowDragAndDropTabs;
			set
			{
				if (value == _allowDragAndDropTabs)
					return;

				_allowDragAndDropTabs = value;
				OnPropertyChanged(nameof(AllowDragAndDropTabs));
			}
		}

		/// <summary>
		/// Gets or sets the IsHelpVisible value.
		/// </summary>
		public static bool IsHelpVisible
		{
			get => SidebarSettings.ShowHelpTab;
			set => SidebarSettings.ShowHelpTab = value;
		}

		/// <summary>
		/// Gets the IsInHouse value.
		/// </summary>
		public bool IsInHouse => _isInHouse;

		public ComboBoxSettingViewModel Language { get; set; }

		public ComboBoxSettingViewModel Mode { get; set; }

		public bool IsAdvancedOptionsSupported
		{
			get
			{
				// The Insert mode (EqFds) alone shows the advanced options.
				return Mode.SelectedComboBoxIndex == (int)ModeType.EqFds;
			}
		}

		public bool IsDataFormattingSupported
		{
			get { return Mode.SelectedComboBoxIndex == (int)ModeType.EqFds; }
		}

		public bool IsDbOrderLinkVisible
		{
			get
			{
				var url = FuelService.ServiceManager.CurrentServiceInfo.DatabaseOrderDialogUrl;
				return !string.IsNullOrEmpty(url);
			}
		}

		public bool IsHighlightColorSupported
		{
			// Compared against the exact host name string, so this is true only inside PowerPoint.
			get { return Globals.OfficeAppInfo.Name.Equals("Microsoft PowerPoint"); }
		}

		public bool IsPowerPoint
		{
			get { return Globals.OfficeAppInfo.Name.Equals("Microsoft PowerPoint"); }
		}

		public ComboBoxSettingViewModel DataNA { get; set; }

		public string DataNACustomString { get; set; }

		public bool IsDataNACustomized { get; set; }

		public ComboBoxSettingViewModel DateFormat { get; set; }

		public ComboBoxSettingViewModel DecimalFormat { get; set; }

		public ComboBoxSettingViewModel ListSyntaxView { get; set; }

		public ComboBoxSettingViewModel TopFormulaGroup { get; set; }

		public ComboBoxSettingViewModel DataPreview { get; set; }

		public ComboBoxSettingViewModel PowerPointDataPreview { get; set; }

		public ColorSelectorViewModel FocusColor { get; set; }

		public ICommand SetFocusColor
		{
			get
			{
				return _setFocusColor ??
				       (_setFocusColor = new RelayCommand(param => { this.FocusColor.SetColorThroughDialog(); }));
			}
		}

		public ICommand OkCommand
		{
			get { return _okCommand ?? (_okCommand = new SaveSidebarSettingDialogCommand(this)); }
		}

		public ICommand ClearPopStateCommand
		{
			get { return _clearPopStateCommand ?? (_clearPopStateCommand = new RelayCommand(param => { this.ClearPopState(); })); }
		}

		private void ClearPopState()
		{
			PopoutManager.PopInAllControls();
			Globals.PopoutRegistry.ClearPop();
		}

		private void DataNA_PropertyChanged(object sender, EventArgs e)
		{
			try
			{
				IsDataNACustomized = (int)DataNAType.Custom == DataNA.SelectedComboBoxIndex;
				OnPropertyChanged(nameof(IsDataNACustomized));
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		/// <summary>
		/// Rebuilds DataNA with the previous selection; when removeCustomNA is true and Custom was
		/// selected, the selection falls back to the default (the first item when the saved
		/// setting is Custom) before the Custom item is removed by its enum index.
		/// </summary>
		public void UpdateDataNAComboItems(bool removeCustomNA)
		{
			// Recreate DataNA (type of IndexedComboBox) 
			// because if you only remove items, the internal binding is ignored
			// and you get a runtimebindungexception the next time the type is changed
			var selectedIndex = DataNA.SelectedComboBoxIndex;
			// DataNA is dereferenced the line above, so this check never sees null here.
			if (DataNA != null)
				DataNA.SelectedComboBoxIndexChanged -= DataNA_PropertyChanged;

			DataNA.Dispose();
			DataNA = new ComboBoxSettingViewModel(SidebarSettings.Language, SidebarSettings.DataNA.Value)
			{
				SelectedComboBoxIndex = selectedIndex
			};
			DataNA.SelectedComboBoxIndexChanged += DataNA_PropertyChanged;
			if (removeCustomNA)
			{
				if ((int)DataNAType.Custom == selectedIndex)
				{
					DataNA.ComboBoxItems[(int)DataNAType.Custom].IsVisible = false;
					DataNA.SetSelectedItemToDefault();
				}

				// Assumes the items are still in enum order so that the Custom value equals its
				// list position.
				DataNA.ComboBoxItems.RemoveAt((int)DataNAType.Custom);
			}
			OnPropertyChanged(nameof(DataNA));
		}

		private void Mode_PropertyChanged(object sender, EventArgs e)
		{
			try
			{
				UpdateDataNAComboItems(Mode.SelectedComboBoxIndex != (int)ModeType.EqFds);
				OnPropertyChanged(nameof(IsAdvancedOptionsSupported));
				OnPropertyChanged(nameof(IsDataFormattingSupported));
			}
			catch (Exception ex)
			{
				TPLogger.Error(ex);
			}
		}

		protected override void OnDispose()
		{
			// Handlers are detached before disposal so a late index change cannot reach a disposed
			// view model.
			if ((Mode) != null)
			{
				Mode.SelectedComboBoxIndexChanged -= Mode_PropertyChanged;
				Mode.Dispose();
			}
			if (DataNA != null)
			{
				DataNA.SelectedComboBoxIndexChanged -= DataNA_PropertyChanged;
				DataNA.Dispose();
			}
			Language.Dispose();
			DataPreview.Dispose();
			DateFormat.Dispose();
			DecimalFormat.Dispose();
			ListSyntaxView.Dispose();

			base.OnDispose();
		}
	}
}
