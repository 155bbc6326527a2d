using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager.ViewModel;

/// <summary>
/// The implementation for the save settings IC Command. This clas will invoke a new event that we need to check at the other levels. 
/// </summary>
public class OutlookSaveSidebarSettingDialogCommand : ICommand
{
    /// <summary>
    /// The dialog viewmodel whose current selections are written back to the settings.
    /// </summary>
    private readonly OutlookSidebarSettingsDialogViewModel _context;

    /// <summary>
    /// The Save Setting Dialog Command that takes in the view.
    /// </summary>
    /// <param name="vm">the View to set values for.</param>
    public OutlookSaveSidebarSettingDialogCommand(OutlookSidebarSettingsDialogViewModel vm)
    {
        _context = vm;
    }

    public bool CanExecute(object parameter)
    {
        return true;
    }

    public void Execute(object parameter)
    {
        try
        {
            // The combo index is cast straight to the enum, so item order must match the enum's
            // value order.
            OutlookSidebarSettings.ParsingMode.Value = (ParsingModeType)_context.ParsingMode.SelectedComboBoxIndex;
            // Index 0 means true here, which only holds when the first item is the true choice.
            OutlookSidebarSettings.NotificationIcon.Value = _context.NotificationIcon.SelectedComboBoxIndex == 0;
            OutlookSidebarSettings.ForceSidebarInAppointments.Value = _context.ForceSidebarInAppointments.SelectedComboBoxIndex == 0;

            OutlookSidebarSettings.OnStartup.Value = (OnStartupType)_context.OnStartup.SelectedComboBoxIndex;

            // The link is written only when it differs, avoiding a store when nothing changed.
            if (OutlookSidebarSettings.CustomSyvarelLink.Value != _context.CustomSyvarelLink)
            {
                OutlookSidebarSettings.CustomSyvarelLink.Value = _context.CustomSyvarelLink;
            }
        }
        catch (Exception ex)
        {
            // A failed save is logged and swallowed, so settings set before the failure stay
            // saved.
            TPLogger.Error(ex);
        }
    }

    /// <summary>
    /// This event will need to be checked at some other point in the model
    /// </summary>
    public event EventHandler CanExecuteChanged
    {
        // Tied to WPF's requery event; CanExecute always returns true, so this only matches the
        // ICommand contract.
        add { CommandManager.RequerySuggested += value; }
        remove { CommandManager.RequerySuggested -= value; }
    }
}


public class OutlookSidebarSettingsDialogViewModel : ViewModelBase
{
    private readonly bool _isInHouse = AtlasProductValidity.IsInhouseUser;

    public bool IsInHouse { get { return _isInHouse; } }
    public ComboBoxSettingViewModel ParsingMode { get; set; }

    private bool _configuratedLoaded = false;

    public bool ConfigurationLoaded
    {
        get { return _configuratedLoaded; }
        set
        {
            if (_configuratedLoaded == value)
            {
                return;
            }

            _configuratedLoaded = value;
            OnPropertyChanged(nameof(ConfigurationLoaded));
        }
    }

    public ComboBoxSettingViewModel NotificationIcon { get; set; }
    public ComboBoxSettingViewModel OnStartup { get; set; }
    public bool CustomHomePageSelected { get; set; }

    private string _customSyvarelLink = null;

    public string CustomSyvarelLink
    {
        get { return _customSyvarelLink; }
        set
        {
            if (_customSyvarelLink == value)
            {
                return;
            }

            _customSyvarelLink = value;
            OnPropertyChanged("CustomSyvarelLink");
        }
    }

    /// <summary>
    /// This field is used to store the last url recieved from the fetching from Mapi. 
    /// This is necessary for cases where the fetching can't get the syvarel link from Mapi therefore, 
    /// we would reset back to the last retrieved fdsuplink. 
    /// </summary>
    public string LastFdsuplink { get; set; } = null;

    public ComboBoxSettingViewModel ForceSidebarInAppointments { get; set; }

    public bool IsMeetingsUser { get; set; }

    /// <summary>
    /// The command is created on first use and reused afterwards.
    /// </summary>
    public ICommand OKCommand { get { return _okCommand ?? (_okCommand = new OutlookSaveSidebarSettingDialogCommand(this)); } }
    ICommand _okCommand;

    public OutlookSidebarSettingsDialogViewModel()
    {
        // setup the comboboxes
        var language = OutlookSidebarSettings.Language;

        // Each combo box is built from the stored value, which becomes its saved default index.
        ParsingMode = new ComboBoxSettingViewModel(language, OutlookSidebarSettings.ParsingMode.Value);
        NotificationIcon = new ComboBoxSettingViewModel(language, BoolDisplayMode.OnOffMode, OutlookSidebarSettings.NotificationIcon.Value);
        OnStartup = new ComboBoxSettingViewModel(language, OutlookSidebarSettings.OnStartup.Value);
        ForceSidebarInAppointments = new ComboBoxSettingViewModel(language, BoolDisplayMode.YesNoMode, OutlookSidebarSettings.ForceSidebarInAppointments.Value);

        LastFdsuplink = OutlookSidebarSettings.LastSyvarelLink.Value;
        CustomSyvarelLink = OutlookSidebarSettings.CustomSyvarelLink.Value;

        CustomHomePageSelected = OutlookSidebarSettings.OnStartup.Value == OnStartupType.Custom;

        // Changes to the start-up choice must refresh CustomHomePageSelected, so the dialog
        // listens for them.
        OnStartup.SelectedComboBoxIndexChanged += OnStartup_PropertyChanged;
    }

    public void Configure(IDictionary<string, object> config)
    {
        if (config == null)
        {
            return;
        }

        // Keys that are missing or not bool are ignored and leave the current values.
        if (config.ContainsKey(nameof(ConfigurationLoaded)) && config[nameof(ConfigurationLoaded)] is bool)
        {
            ConfigurationLoaded = (bool)config[nameof(ConfigurationLoaded)];
        }

        if (config.ContainsKey(nameof(IsMeetingsUser)) && config[nameof(IsMeetingsUser)] is bool)
        {
            IsMeetingsUser = (bool)config[nameof(IsMeetingsUser)];
            OnPropertyChanged(nameof(IsMeetingsUser));
        }
    }

    /// <summary>
    /// In the case we do not get the url from Mapi to populate the Window then we use the last Fdsuplink that was saved when we first opened the window. 
    /// </summary>
    public void UpdateCustomSyvarelLink()
    {
        // In the case that the two are already sharing the same link, then there is no reason to requery. 
        if (CustomSyvarelLink == LastFdsuplink)
        {
            return;
        }

        // Falls back to the link read from settings when the dialog opened.
        CustomSyvarelLink = LastFdsuplink;
    }

    private void OnStartup_PropertyChanged(object sender, PropertyChangedEventArgs e)
    {
        try
        {
            // Index 2 is taken to be the custom home page choice, so OnStartupType's order must
            // keep it third.
            CustomHomePageSelected = OnStartup.SelectedComboBoxIndex == 2;
            OnPropertyChanged("CustomHomePageSelected");
        }
        catch (Exception ex)
        {
            TPLogger.Error(ex);
        }
    }

    protected override void OnDispose()
    {
        ParsingMode.Dispose();
        NotificationIcon.Dispose();
        if (OnStartup != null)
        {
            // Unhooking before dispose stops the combo box from keeping this viewmodel alive.
            OnStartup.SelectedComboBoxIndexChanged -= OnStartup_PropertyChanged;
            OnStartup.Dispose();
        }
        ForceSidebarInAppointments.Dispose();

        base.OnDispose();
    }
}
