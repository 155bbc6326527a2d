/*
 * Backs a SharePoint Online settings screen, tracking sign-in state, account text and an enable
 * switch, and raising change notifications for each. InitAsync reads the stored setting, remembers
 * it, and tries a silent token acquisition. The sign-in and sign-out commands go through the token
 * manager, are guarded by IsLoading so only one runs at a time, and update the shown account on
 * success. StoreSettings writes the switch back only if it changed since InitAsync.
 */
using System;
using System.Security.Claims;
using System.Threading.Tasks;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline;
using BelreVo.Office.Productivity.Core.Mvvm;
using EvtaTra.Utilities;
using Logger = EvtaTra.Utilities.Logger;
using DMUtilities;
using QuavoTec;
using Microsoft.Identity.Client;

namespace BelreVo.Office.Productivity.Core.ViewModels
{
    public class SharePointOnlineSettingsViewModel : ObservableObject
    {
        internal const string SignInText = "Sign in";
        internal const string SwitchAccountText = "Switch account";

        internal const string FailedToSignInErrorMessage = "Failed to sign in to SharePoint Online.";

        private readonly IMicrosoftIdentityTokenManager _tokenManager;
        private readonly ICustomWinformDialogWrapper _dialogWrapper;
        private readonly ISharePointOnlineSettings _sharePointSettings;

        private string _accountText;
        private string _displayNameText;
        private bool _isSignedIn;
        private bool _disableSharePointOnline;
        /// <summary>
        /// Holds the value loaded in InitAsync, so StoreSettings can skip writing an unchanged
        /// setting.
        /// </summary>
        private bool _originalDisableSharePointOnline;
        private string _signInButtonText = SignInText;
        /// <summary>
        /// Starts true, so SignIn and SignOut do nothing until InitAsync's finally block clears it.
        /// </summary>
        private bool _isLoading = true;

        public SharePointOnlineSettingsViewModel(
            IMicrosoftIdentityTokenManager tokenManager, 
            ICustomWinformDialogWrapper dialogWrapper,
            ISharePointOnlineSettings sharePointSettings)
        {
            _tokenManager = tokenManager;
            _dialogWrapper = dialogWrapper;
            _sharePointSettings = sharePointSettings;
            SignInCommand = new AsyncRelayCommand<object>(SignIn);
            SignOutCommand = new AsyncRelayCommand<object>(SignOut);
        }

        public string SignInButtonText
        {
            get => _signInButtonText;
            set => SetField(ref _signInButtonText, value);
        }

        public string AccountText
        {
            get => _accountText;
            set => SetField(ref _accountText, value);
        }

        public bool IsSignedIn
        {
            get => _isSignedIn;
            set
            {
               // IsSignedOut is computed, so it is notified only when IsSignedIn actually changes.
               if (SetField(ref _isSignedIn, value))
               {
                   OnPropertyChanged(nameof(IsSignedOut));
               }
            }
        }

        public bool IsSignedOut => !IsSignedIn;

        internal bool IsLoading
        {
            get => _isLoading;
            set
            {
                if (SetField(ref _isLoading, value))
                {
                    OnPropertyChanged(nameof(IsNotLoading));
                }
            }
        }

        public bool IsNotLoading => !IsLoading;

        public string DisplayNameText
        {
            get => _displayNameText;
            set => SetField(ref _displayNameText, value);
        }

        public bool DisableSharePointOnline
        {
            get => _disableSharePointOnline;
            set => SetField(ref _disableSharePointOnline, value);
        }

        public IAsyncCommand<object> SignInCommand { get; }
        public IAsyncCommand<object> SignOutCommand { get; }

        public async Task InitAsync()
        {
            bool enabled = _sharePointSettings.IsBelreVoSharePointOnlineEnabled();

            // The setting stores an enabled flag while the view binds a disable flag, so the value
            // is inverted here and inverted back in StoreSettings.
            DisableSharePointOnline = !enabled;
            _originalDisableSharePointOnline = _disableSharePointOnline;

            AuthenticationResult authResult;
            try
            {
                IsLoading = true;

                authResult = await _tokenManager.AcquireTokenSilentlyAsync();
            }
            catch (MsalUiRequiredException)
            {
                IsSignedIn = false;
                return;
            }
            catch (Exception ex)
            {
                Logger.LogError("An unexpected error occurred when trying to sign in silently", ex);
                return;
            }
            finally
            {
                // Runs on every exit path, including both early returns.
                IsLoading = false;
            }

            OnSignedIn(authResult);
        }

        private async Task SignIn()
        {
            // A second click while a token call is in flight returns at once.
            if (IsLoading)
            {
                return;
            }

            AuthenticationResult authResult;
            try
            {
                IsLoading = true;

                authResult = await _tokenManager.AcquireTokenInteractiveAsync();
            }
            catch (MsalException ex) when (ex.ErrorCode == "authentication_canceled")
            {
                Logger.LogDebug($"Interactive sign in was canceled");
                return;
            }
            catch (Exception ex)
            {
                Logger.LogError($"Failed to sign in interactively", ex);
                // Any other failure shows a fixed message in a dialog and keeps the previous
                // sign-in state.
                _dialogWrapper.ShowDialog(
                    FailedToSignInErrorMessage,
                    null
                );
                return;
            }
            finally
            {
                IsLoading = false;
            }

            OnSignedIn(authResult);
        }

        private void OnSignedIn(AuthenticationResult authResult)
        {
            AccountText = authResult.Account.Username;
            // After sign-in the button offers to switch account; SignOut restores the plain
            // sign-in text.
            SignInButtonText = SwitchAccountText;

            // Uses the first "name" claim; if there is none, DisplayNameText becomes null.
            var name = authResult.ClaimsPrincipal.FindFirst(c => c.Type == "name")?.Value;
            DisplayNameText = name;

            IsSignedIn = true;
        }

        private async Task SignOut()
        {
            if (IsLoading)
            {
                return;
            }

            try
            {
                IsLoading = true;

                await _tokenManager.RemoveAccountsAsync();
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to remove accounts", ex);
                // A failed removal is only logged, and the shown account stays as it was.
                return;
            }
            finally
            {
                IsLoading = false;
            }

            AccountText = null;
            DisplayNameText = null;
            SignInButtonText = SignInText;
            IsSignedIn = false;
        }

        public void StoreSettings()
        {
            // For example, if the setting was enabled at load and the user ticks disable,
            // SetBelreVoSharePointOnlineEnabled(false) is called.
            if (_originalDisableSharePointOnline != _disableSharePointOnline)
            {
                _sharePointSettings.SetBelreVoSharePointOnlineEnabled(!_disableSharePointOnline);
            }
        }
    }
}
