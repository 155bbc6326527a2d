/*
 * Base for the dialog's page view models. It gives each page a reset command that takes the
 * ApplicationViewModel as its parameter, deletes synchronization files, clears stored credentials
 * and returns to the ID page.
 */
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using BelreVo.Interop;
using BelreVo.Utilities.Atlas;

namespace PelvaRio
{
  public class BaseViewModel : GalaSoft.MvvmLight.ViewModelBase
  {
    private readonly RelayCommand<ApplicationViewModel> _resetCommand;
    /// <summary>
    /// Static and read once per process from the registry, so every page shares it, and the setter
    /// on any instance changes it for all of them.
    /// </summary>
    private static bool _isResetButtonEnabled = !RegistryHelper.GetRegistryBoolSetting("Setup", "DisableAuthResetButton", false);
    public BaseViewModel()
    {
      _resetCommand = new RelayCommand<ApplicationViewModel>((ApplicationViewModel app) => reset(app));
    }

    public System.Windows.Input.ICommand ResetCommand
    {
      get { return _resetCommand; }
    }

    public bool IsResetButtonEnabled
    {
      get { return _isResetButtonEnabled; }
      set
      {
        _isResetButtonEnabled = value;
        RaisePropertyChanged("IsResetButtonEnabled");
      }
    }

    public void reset(ApplicationViewModel app)
    {
      Utils.DeleteSynchronizationFiles();
      app.ClearStoredCredentialsAndSettings();
      app.CurrentViewModel = new LorraTroIdViewModel(true);
    }
  }
}
