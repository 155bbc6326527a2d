/*
 * Holds the top-level state of the authentication dialog. At construction it reads the saved
 * username, serial and proxy credentials from the credentials file and the user ID from its own
 * file, then discards values that fail the checks below, and finally picks the first page.
 * CurrentViewModel is the page on screen, and other pages and BaseViewModel.reset replace it.
 * RequestPasscodeForUserID calls the auth service and turns the HTTP status into the next page.
 * Setting DialogResult to true in a non-modal dialog notifies the callback.
 */
using System;
using System.Linq;
using System.Net;
using System.Security;
using GalaSoft.MvvmLight;
using GalaSoft.MvvmLight.Command;
using Newtonsoft.Json.Linq;


namespace PelvaRio
{
  public class ApplicationViewModel : ViewModelBase
  {
    public AuthenticationServiceCaller AuthServiceCaller;
    private BaseViewModel _currentPageViewModel;
    private bool? _dialogResult;
    private IAuthDialogCallback _callback;

    public bool AllowAutoValidateReset = true;

    public ApplicationViewModel(AuthenticationServiceCaller authServiceCaller, bool modal = true, IAuthDialogCallback callback = null)
    {
      AuthServiceCaller = authServiceCaller;

      // Must run first, because the checks below and IsResyncing read the values it loads.
      LoadCredentialsFromDisk();
      // If the Serial contains an 'L' or 'H' then Auth reset is required.
      if ((!string.IsNullOrEmpty(StoredSerial)) && (StoredSerial.Contains("L") || StoredSerial.Contains("H")))
      {
        StoredSerial = string.Empty;
        StoredUsername = string.Empty;
      }

      //If User doesn't have valid Email in User ID file, clear the file and then reset identification.
      if ((!string.IsNullOrEmpty(StoredUserID)) && (StoredUserID.Contains("@contoso.example") || !StoredUserID.Contains("@")))
      {
        // A user ID at one particular domain, or one without '@', is blanked in memory and
        // overwritten in the file, so the next launch starts without it.
        StoredUserID = string.Empty;
        Utils.WriteUserIDToFile(StoredUserID);
      }

      // Computed after the clearing above, so a serial containing 'L' or 'H' never counts as a
      // resync. Username, serial and device ID must all be non-empty.
      IsResyncing = !string.IsNullOrEmpty(StoredUsername) && !string.IsNullOrEmpty(StoredSerial) && !string.IsNullOrEmpty(AuthServiceCaller.GetDeviceID());

      bool useAccountNumber = string.IsNullOrEmpty(StoredUserID);

      if (IsOAuthEnabled())
      {
        CurrentViewModel = new LorraTroViewModel(this);
      } else {
        CurrentViewModel = new LorraTroIdViewModel(useAccountNumber);
      }
      
      // Modal and the callback are assigned after the first page is built, so that page's
      // constructor still sees Modal as false and no callback.
      Modal = modal;

      _callback = callback;

    }

    /// <summary>
    /// Any exception from the service counts as disabled, which sends the constructor to the ID
    /// page instead of the OAuth page.
    /// </summary>
    internal bool IsOAuthEnabled()
    {
      try
      {
        return AuthServiceCaller.IsOAuthEnabled();
      }
      catch
      {
        return false;
      }
    }

    internal void SetCurrentViewModel(BaseViewModel viewModel)
    {
      CurrentViewModel = viewModel;
    }

    /// <summary>
    /// Resets in-memory state only, to null rather than empty. Nothing here writes the files, and
    /// CurrentViewModel is left as it is.
    /// </summary>
    public void ClearStoredCredentialsAndSettings()
    {
      StoredUserID = null;
      StoredProxyPassword = null;
      StoredProxyUsername = null;
      StoredSerial = null;
      StoredUsername = null;
      HasStoredProxyCredentials = false;
      IsResyncing = false;
    }

    public void RequestPasscodeForUserID(string userID, bool isResyncing)
    {
      HttpStatusCode responseCode;
      // Proxy credentials go with the request only when both were found on load. Otherwise an
      // empty username and a null password are sent.
      if (HasStoredProxyCredentials)
      {
        responseCode = AuthServiceCaller.GeneratePasscodeForUserId(userID, StoredProxyUsername, StoredProxyPassword);
      }
      else
      {
        responseCode = AuthServiceCaller.GeneratePasscodeForUserId(userID, string.Empty, null);
      }

      switch (responseCode)
      {
        case HttpStatusCode.Accepted: // email sent to user
          CurrentViewModel = new PasscodeViewModel(userID, isResyncing);
          break;
        // A 401 here gives UnexpectedError with reset allowed, whereas GenerateErrorView maps 401
        // to Unauthorized.
        case HttpStatusCode.Unauthorized: // 401 auth failed
          CurrentViewModel = new ErrorViewModel(true, ErrorViewModel.ErrorID.UnexpectedError);
          break;
        case HttpStatusCode.ProxyAuthenticationRequired: // no proxy credentials stored on client
          CurrentViewModel = WebProxyViewModel.GetProxyModelForUserID(userID, HasStoredProxyCredentials);
          break;
        default:
          CurrentViewModel = ErrorViewModel.GenerateErrorView(responseCode);
          break;
      }
    }

    private void LoadCredentialsFromDisk()
    {
      // The credentials file must be JSON with username, serial, proxyUsername and proxyPassword
      // keys, and Parse throws on text that is not JSON.
      JObject savedCreds = JObject.Parse(AuthServiceCaller.ReadCredentialsFromFile());
      StoredUsername = savedCreds["username"].ToString();
      StoredSerial = savedCreds["serial"].ToString();
      
      StoredUserID = Utils.ReadUserIDFromFile().ToLower();

      ReadProxyCredentials(savedCreds);
    }

    private void ReadProxyCredentials(JObject json)
    {
      string proxyUsername = json["proxyUsername"].ToString();
      string proxyPassword = json["proxyPassword"].ToString();
      // Both parts are required. If either is empty the flag is cleared, and the stored proxy
      // properties keep their earlier values.
      if (string.IsNullOrEmpty(proxyUsername) || string.IsNullOrEmpty(proxyPassword))
      {
        HasStoredProxyCredentials = false;
        return;
      }
      else
      {
        StoredProxyUsername = proxyUsername;
        StoredProxyPassword = PasswordHelper.ConvertToSecureString(proxyPassword);
        HasStoredProxyCredentials = true;
      }
    }

    #region Properties

    #region Public Properties

    public bool IsResyncing { get; private set; }

    public bool HasStoredProxyCredentials { get; private set; }

    public bool Modal { get; private set; }

    public string StoredUserID { get; private set; }

    public string StoredUsername { get; private set; }

    public string StoredSerial { get; private set; }

    public string StoredProxyUsername { get; private set; }

    public SecureString StoredProxyPassword { get; private set; }

    public BaseViewModel CurrentViewModel
    {
      get 
      { 
        return _currentPageViewModel; }
      set
      {
        _currentPageViewModel = value;
        RaisePropertyChanged("CurrentViewModel");
      }
    }

    public bool? DialogResult
    {
      get { return _dialogResult; }
      set
      {
        _dialogResult = value;

        // The callback fires only for a true result in a non-modal dialog, and it runs before the
        // change notification goes out. In modal use, WindowCloser sets the window's DialogResult
        // instead.
        if (_dialogResult == true && !Modal && _callback != null)
        {
          _callback.OnAuthenticated();
        }

        RaisePropertyChanged("DialogResult");
      }
    }
    #endregion
    #endregion
  }
}
