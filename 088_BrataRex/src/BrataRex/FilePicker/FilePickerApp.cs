/*
 * Bridges a browser-hosted file picker page to the desktop app: the constructor serializes the
 * input options once and registers five named JS functions, and LoadPicker then asks the loader to
 * navigate. The page pulls the access token and the options JSON through promise callbacks. It
 * reports its outcome through OnPick, OnCancel or OnFatalError, and every one of those handlers
 * ends by raising CloseRequested. Owners should read Result when CloseRequested fires; it holds
 * the parsed pick, or stays null if nothing was parsed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Services;
using BelreVo.Platform.Browser.JavascriptRegistration;
using BelreVo.Interop.Browser;
using BrataRex.FilePicker.Models;
using DMUtilities;
using QuavoTec;
using EvtaTra.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;

namespace BrataRex.FilePicker
{
    /// <summary>
    /// The app interface to the file picker.
    /// This is NOT tied to any WPF objects, such as WPFControls or browser control wrappers.
    /// </summary>
    public class FilePickerApp
    {
        /// <summary>
        /// Makes the options JSON use camelCase property names and enum names rather than numbers,
        /// and leaves out null properties entirely.
        /// </summary>
        internal static readonly JsonSerializerSettings InputOptionsJsonSerializerSettings =
            new JsonSerializerSettings()
            {
                ContractResolver = new CamelCasePropertyNamesContractResolver(),
                Converters = new List<JsonConverter>() { new StringEnumConverter() },
                NullValueHandling = NullValueHandling.Ignore
            };

        public const string FatalErrorMessage =
            "Contoso was unable to complete this action, please try again. If this issue persists, please contact Contoso support.";

        /// <summary>
        /// Built once in the constructor and handed to the page verbatim on every
        /// GetPickerInputOptions call, so later changes to the options object are not seen.
        /// </summary>
        private readonly string _filePickerInputOptions;
        private readonly JSPromiseRegistry _jsPromiseRegistry;
        private readonly IWebAppLoader _webAppLoader;
        private readonly IMicrosoftIdentityTokenManager _tokenManager;
        private readonly ICustomWinformDialogWrapper _dialog;

        /// <summary>
        /// Set if the close is requested from the file picker.
        /// </summary>
        public event EventHandler CloseRequested;

        /// <summary>
        /// The result data (Picked file) that Lima supplies the Office/File picker.
        /// </summary>
        public JToken Result { get; private set; }

        public FilePickerApp(FilePickerInputOptions filePickerInputOptions, JSPromiseRegistry jsPromiseRegistry, IWebAppLoader webAppLoader, IMicrosoftIdentityTokenManager tokenManager, ICustomWinformDialogWrapper dialog)
        {
            // The options are checked separately because only their JSON form is kept, not the
            // object itself.
            if (filePickerInputOptions == null) throw new ArgumentNullException(nameof(filePickerInputOptions));

            _jsPromiseRegistry = jsPromiseRegistry ?? throw new ArgumentNullException(nameof(jsPromiseRegistry));
            _webAppLoader = webAppLoader ?? throw new ArgumentNullException(nameof(webAppLoader));
            _tokenManager = tokenManager ?? throw new ArgumentNullException(nameof(tokenManager));
            _dialog = dialog ?? throw new ArgumentNullException(nameof(dialog));
            _filePickerInputOptions = JsonConvert.SerializeObject(filePickerInputOptions, InputOptionsJsonSerializerSettings);

            // Runs last so every handler finds its fields already assigned; the page can only
            // reach these handlers after LoadPicker navigates.
            RegisterJsBindings();
        }

        /// <summary>
        /// Loads the Url on the browser for the Office/File Picker.
        /// </summary>
        public void LoadPicker()
        {
            _webAppLoader.NavigateUrlOnLoad();
        }

        private void RegisterJsBindings()
        {
            // The function names together with the "FilePickerBindings" namespace form the
            // contract the page calls by, so renaming either one breaks the picker.
            _jsPromiseRegistry.RegisterFunction("GetAccessToken", "FilePickerBindings", GetAccessToken);
            _jsPromiseRegistry.RegisterFunction("GetPickerInputOptions", "FilePickerBindings", GetPickerInputOptions);
            _jsPromiseRegistry.RegisterFunction("OnPick", "FilePickerBindings", OnPick);
            _jsPromiseRegistry.RegisterFunction("OnCancel", "FilePickerBindings", OnCancel);
            _jsPromiseRegistry.RegisterFunction("OnFatalError", "FilePickerBindings", OnFatalError);
        }

        /// <summary>
        /// Reports through the callback, not by throwing. Any failure, including a missing or
        /// non-string first argument, goes to OnError as the exception text.
        /// </summary>
        private async void GetAccessToken(Array arguments, IReturnValueCallback callback)
        {
            Logger.LogDebug("Received GetAccessToken call from the browser file picker.");

            try
            {
                // Only the first argument is used, and it must be a string: Cast throws on any
                // other type and First throws on an empty array, and the catch below handles both.
                string resource = arguments.Cast<string>().First();

                string accessToken = await _tokenManager.AcquireAccessTokenAsync(new [] { resource }, CancellationToken.None, true);

                callback.OnSuccess(accessToken);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to acquire access token for file picker.", e);

                callback.OnError(e.ToString());
            }
        }

        private void GetPickerInputOptions(Array arguments, IReturnValueCallback callback)
        {
            Logger.LogDebug("Received GetPickerInputOptions call from the browser file picker.");

            // Hands over the JSON text as a string, so the page has to parse it itself.
            callback.OnSuccess(_filePickerInputOptions);
        }

        /// <summary>
        /// Has no callback, so errors cannot be returned to the page; a parse failure is shown in a
        /// dialog, and Result keeps its earlier value.
        /// </summary>
        private void OnPick(Array arguments)
        {
            Logger.LogDebug("Received OnPick call from the browser file picker.");

            try
            {
                string pickerResult = arguments.Cast<string>().First();
                Result = JToken.Parse(pickerResult);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to parse picked item arguments from file picker.", e);

                _dialog.ShowDialog(FatalErrorMessage);
            }
            finally
            {
                // Sits in finally so the picker closes whether or not parsing succeeded.
                OnCloseRequested();
            }
        }

        private void OnFatalError(Array arguments)
        {
            Logger.LogDebug("Received OnFatalError call from the browser file picker.");

            List<string> errorArguments = arguments.Cast<string>().ToList();
            // ElementAtOrDefault yields null for absent entries, so a call with zero or one
            // argument still logs and closes.
            string errorCode = errorArguments.ElementAtOrDefault(0);
            string errorData = errorArguments.ElementAtOrDefault(1);

            Logger.LogError($"The file picker failed with error code: '{errorCode}' and error data: '{errorData}'");

            // The dialog is shown before the close is requested.
            _dialog.ShowDialog(FatalErrorMessage);
            OnCloseRequested();
        }

        private void OnCancel(Array arguments)
        {
            Logger.LogDebug("Received OnCancel call from the browser file picker.");

            // Leaves Result unchanged, so a cancel on a fresh picker leaves it null.
            OnCloseRequested();
        }

        private void OnCloseRequested()
        {
            // With no subscribers this does nothing; otherwise it runs the handlers synchronously
            // on the thread that made the JS call.
            CloseRequested?.Invoke(this, EventArgs.Empty);
        }
    }
}
