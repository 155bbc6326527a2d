using System;
using System.Text;
using System.Windows.Input;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.WPF.Controls;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.ViewModels.Document
{
    public class SdmHomepageViewModel : ViewOnlyDocumentViewModel
    {
        /// <summary>
        /// Assigned once in the constructor: either the serialized parameters or an empty string
        /// when script tags were found.
        /// </summary>
        private readonly string _userPreferencePostData;

        public SdmHomepageViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition docDefinition) : base(sdmWindowViewModel, docDefinition)
        {
            Parameters = new HomepageParameters();

            // Runs before serialization, so removed links never reach the posted data.
            FavoriteSites.RemoveAnyInvalidUrls(Parameters.FavoriteRemoteLinks);

            var data = JsonHelper.SerializeAndEncodeToCamelCaseJson(Parameters);
            // On a match the constructor returns early, so PostData is empty and the Url handler
            // below is never subscribed.
            if (ContainsScriptTags(data))
            {
                Logger.LogError("Script tags found in data for home page");
                _userPreferencePostData = "";
                return;
            }
            _userPreferencePostData = data;

            // Show the SDM homepage directly not url#
            DocumentDefinition.PropertyChanged += DocumentDefinition_PropertyChanged;
        }

        private void DocumentDefinition_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only Url changes are handled, and the property name is compared without regard to
            // case.
            if (e.PropertyName.Equals("Url", StringComparison.CurrentCultureIgnoreCase))
            {
                if (!string.IsNullOrEmpty(DocumentDefinition.Url))
                {
                    // Example: with HomepageAddress A, both A# and A/# are reset to A, while the
                    // address comparison itself is exact and case-sensitive. Setting Url raises
                    // this handler again, but the new value no longer matches, so it stops there.
                    if (DocumentDefinition.Url.Equals(Settings.HomepageAddress + "#") || DocumentDefinition.Url.Equals(Settings.HomepageAddress + "/#"))
                    {
                        // Fix "used to be" hash url to avoid home page not loading
                        DocumentDefinition.Url = Settings.HomepageAddress;
                    }
                }
            }
        }

        private bool ContainsScriptTags(string unencodedPostData)
        {
            // Searches the JSON with ordinal, case-insensitive matching for either an opening or a
            // closing script tag anywhere in the text.
            return unencodedPostData.IndexOf("</script", StringComparison.OrdinalIgnoreCase) != -1 || unencodedPostData.IndexOf("<script", StringComparison.OrdinalIgnoreCase) != -1;
        }

        public override string PostData
        {
            get { return _userPreferencePostData; }
        }

        public HomepageParameters Parameters { get; set; }

        public ICommand DocumentOpenCommand
        {
            get
            {
                // A new RelayCommand is created on each get. The parameter is cast with as, so a
                // non-string parameter reaches DocumentOpenCommandExecute as null.
                return new RelayCommand(o => DocumentOpenCommandExecute(o as string));
            }
        }
        
        public ICommand OpenFilingsCommand
        {
            get
            {
                return new RelayCommand(o =>
                {
                    // The usage event is logged before the app path is checked, so it is recorded
                    // even when OpenExternalApp returns early.
                    UsageLogger.Log(SdmUsageEvent.HomePageLaunchFilingsViewer);
                    OpenExternalApp(Settings.LaunchFilingsPath, o as string);
                });
            }
        }

        public ICommand OpenInvestmentResearchCommand
        {
            get
            {
                return new RelayCommand(o =>
                {
                    UsageLogger.Log(SdmUsageEvent.HomePageLaunchIRViewer);
                    OpenExternalApp(Settings.LaunchInvestmentResearchPath, o as string);
                });
            }
        }

        public ICommand LaunchHelpCommand
        {
            // Hands back the window view model's command rather than creating a new one.
            get { return SdmWindowViewModel.LaunchHelpCommand; }
        }

        /// <summary>
        /// Open document when the document hyperlink is clicked or the open document button is clicked
        /// </summary>
        private void DocumentOpenCommandExecute(string url)
        {
            try
            {
                // The local-or-remote test only chooses which usage event is logged. Both cases
                // open through OpenDocument.
                if (DocumentHelper.IsLocalFilePath(url))
                {
                    UsageLogger.Log(SdmUsageEvent.HomePageOpenLocalDocument);
                }
                else
                {
                    UsageLogger.Log(SdmUsageEvent.HomePageOpenRemoteDocument);
                }

                OpenDocument(url);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        private void OpenExternalApp(string appPath, string url)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(appPath))
                {
                    Logger.LogError("The app path is not passed in.");
                    return;
                }

                var sb = new StringBuilder("syvarel://belrevo/").Append(appPath);

                if (!string.IsNullOrWhiteSpace(url))
                {
                    sb.Append(url);
                }

                OpenDocument(sb.ToString());
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        private void OpenDocument(string url)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(url))
                {
                    Logger.LogError("the URL is not passed in. No action will be executed. Please check the logic.");
                    return;
                }

                // Navigation goes through the application's current active window view model, not
                // through the SdmWindowViewModel passed to the constructor.
                AppEnvironment.Instance.ActiveSdmWindowViewModel.NavigateToUrl(url, true, false);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }
    }
}
