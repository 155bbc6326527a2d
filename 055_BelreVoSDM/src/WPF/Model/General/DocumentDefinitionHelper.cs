using System;
using System.Linq;
using SDMUtilities.Models;
using BelreVo.SDM.Lib.Models;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.WPF.ViewModels;
using BelreVo.SDM.BeldeRix;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Provides factory methods for creation of instances of 
    /// <see cref="IDocumentDefinition"/>
    /// </summary>
    public static class DocumentDefinitionHelper
    {
        private const string FdsDocumentHttpQueryDocNameKey = "fdsdocname";


        /// <summary>
        /// Is the argument naviagating to an external Url pointing to a pdf file (or does it point to a pdf platform link)
        /// </summary>
        /// <param name="args"></param>
        /// <returns></returns>
        private static bool IsUrlNavigateEventArgsPointingToOnlinePdf(this LinkNavigateEventArgs args)
        {
            // For non-Url destinations this is false no matter what the PDF flag or extension
            // says.
            return args.Navigate == LinkNavigateEventArgs.Destination.Url
                   &&
                   ( args.IsOnlinePdf || DocumentHelper.GetDocTypeFromUrl(args.LinkUrl) == DocumentType.PDF );
        }

        /// <summary>
        /// Must first try <see cref="LinkNavigateEventArgs.FdsDocName"/> followed by attempting to derive this from the URL
        /// </summary>
        /// <param name="args"></param>
        /// <param name="url"></param>
        /// <returns></returns>
        private static string GetFdsDocumentTitleFromNavigationArgs(LinkNavigateEventArgs args, string url)
        {
            try
            {
                // The explicit document name from the navigation args wins over the query-string
                // value. Both are percent-decoded, so "Q3%20Report" becomes "Q3 Report".
                if ( !string.IsNullOrEmpty(args.FdsDocName) )
                {
                    return Uri.UnescapeDataString(args.FdsDocName);
                }
                return GetFdsDocumentTitleFromUrl(url);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to get FDS document title", e);
                // An unescape failure on a malformed name ends up here and yields the placeholder
                // title rather than an exception.
                return "Unknown Title";
            }
        }

        private static string GetFdsDocumentTitleFromUrl(string url)
        {
            try
            {
                // Throws UriFormatException for a relative or malformed URL, and the catch below
                // turns that into the placeholder title.
                string decodedDocName = DocumentHelper.GetParameterValue(new Uri(url), FdsDocumentHttpQueryDocNameKey);
                // The placeholder is substituted before unescaping; it holds no escape sequences,
                // so it comes back unchanged.
                decodedDocName = string.IsNullOrEmpty(decodedDocName) ? "Unknown Title" : decodedDocName;
                return Uri.UnescapeDataString(decodedDocName);
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to get FDS document title", e);
                return "Unknown Title";
            }
        }

        /// <summary>
        /// Tries creating an instance of <see cref="IDocumentDefinition"/> based on the URL passed in.
        /// If the URL is a reference to an online PDF source document some special care is taken. 
        /// 
        /// If the navigation args is passed in as null, the function attempts to derive the info from
        /// the URL. If however the navigation args are not-null, in certain cases, some info is 
        /// preferred using the navigation args. 
        /// 
        /// In this case, the following atributes are attempted to be derived from the navigation
        /// args first before resorting to deriving from the url - Document type and Document title.
        /// </summary>
        /// <param name="url"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        public static IDocumentDefinition GetDocumentDefinitionFromUrl(string url, LinkNavigateEventArgs args = null)
        {
            // Null or empty input yields null rather than a definition. Callers must handle a null
            // return.
            if ( string.IsNullOrEmpty(url) )
            {
                Logger.LogWarning("Empty URL passed in when trying to create doc defn");
                return null;
            }

            // Note that even if a URL from within BelreVo is invalid a document is returned as we
            // are not VERIFYING the URL we are simply detecting if it is valid and creating doc definition 

            if ( DocumentHelper.IsUrlPointingToBelreVoOnlineLocation(url) )
            {
                // The session is attempted before any definition for an online location is built;
                // its outcome is not checked here.
                Authenticator.TryEstablishSession();
                DocumentType documentType;
                string fdsDocumentTitle;

                if ( args != null ) // if navigation args are available, we rely on it to figure out doc type & title
                {
                    // With args present, any result other than PDF is treated as Html, so other
                    // document types are never produced on this branch.
                    documentType = args.IsUrlNavigateEventArgsPointingToOnlinePdf()
                                       ? DocumentType.PDF
                                       : DocumentType.Html;
                    fdsDocumentTitle = GetFdsDocumentTitleFromNavigationArgs(args, url);
                }
                else // Else we derive it from the URL
                {
                    documentType = DocumentHelper.GetDocTypeFromUrl(url);
                    fdsDocumentTitle = GetFdsDocumentTitleFromUrl(url);
                }
                // Online locations always get the immutable definition, whose Url and Title
                // setters ignore writes.
                return new ImmutableDocumentDefinition(fdsDocumentTitle, url, documentType);
            }

            // if not a valid URL from within the BelreVo network use the mutable definition
            return new MutableDocumentDefinition(url);
        }

        /// <summary>
        /// Tries creating an instance of <see cref="IDocumentDefinition"/> based on the navigation
        /// args passed in. If the destination is an external URL, it calls into 
        /// <see cref="DocumentDefinitionHelper.GetDocumentDefinitionFromUrl"/>
        /// passing in the navigation args. This allows for robust handling for the case where the 
        /// URL points to an online PDF source document.
        /// </summary>
        /// <param name="args"></param>
        /// <returns>An object that encapsulates information about a document that is being navigated to; can be null on failure</returns>
        public static IDocumentDefinition GetDocumentDefinitionFromNavigationEventArgs(
            LinkNavigateEventArgs args)
        {
            try
            {
                // A null args throws here, and the catch returns null.
                switch ( args.Navigate )
                {
                    case LinkNavigateEventArgs.Destination.Homepage:
                        // No args are passed, so an online homepage takes its type and title from
                        // the URL.
                        return GetDocumentDefinitionFromUrl(AppEnvironment.Instance.SettingsViewModel.HomepageAddress);

                    case LinkNavigateEventArgs.Destination.Url:
                        return GetDocumentDefinitionFromUrl(args.LinkUrl, args);

                    case LinkNavigateEventArgs.Destination.Link:
                        {
                            SourceWrapper source = args.GetSource();

                            // first try getting info from navigation source ..
                            if ( !string.IsNullOrEmpty(source.DocDefn.FdsDocName) )
                            {
                                // at this point we know that the source is not part of the BelreVo hosted website, so
                                // we need not worry about getting the URL to have auth otherwise we would use
                                // overload with click args for dealing with *well formed URIs pdf*
                                Authenticator.TryEstablishSession();
                                DocumentType type = DocumentHelper.GetDocTypeFromUrl(source.DocDefn.FdsDocUrl);
                                return new ImmutableDocumentDefinition(source.DocDefn.FdsDocName,
                                                                       source.DocDefn.FdsDocUrl, type);
                            }
                            // When no candidate location is found, the user is shown a message and
                            // null is returned. Callers must not navigate in that case.
                            string docLoc = DocumentHelper.ExtractFirstPossibleDocLocation(source.DocDefn.PossibleDocLocations().Cast<string>());
                            if ( string.IsNullOrEmpty(docLoc) )
                            {
                                Logger.LogInfo("No valid doc location found for link nav args. Navigation won't happen.");
                                AppEnvironment.Instance.ShowMessage(
                                        "Could not locate the specified document. Please make sure the file has not been moved or renamed and try again.",
                                        SdmInfoBarType.End);

                                return null;
                            }

                            // The args travel with the resolved location, so an online location
                            // still prefers the args for type and title.
                            return GetDocumentDefinitionFromUrl(docLoc, args);
                        }


                    default:
                        return null;
                }
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to get document definition from navigation event args", e);
                // Every failure, including an exception from the message display, collapses to
                // null.
                return null;
            }
        }
    }
}
