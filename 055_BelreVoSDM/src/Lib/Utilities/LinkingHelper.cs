namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Linq;
    using BeldeRix;
    using EvtaTra.Utilities;
    using SDMUtilities.Utilities;
    using WPF.Model.General;
    using WPF.ViewModels.Document;

    public static class LinkingHelper
    {
        /// <summary>
        /// To determine if two URLs matches
        /// </summary>
        [DebuggerStepThrough]
        public static bool AreTwoLinkingUrlTheSame(string a, string b)
        {
            // Any exception, including a null argument or an unparsable URI, is logged and yields
            // "not the same".
            try
            {
                a = a.Trim();
                b = b.Trim();

                a = DocumentHelper.ProcessFdsDocumentUrl(a);
                b = DocumentHelper.ProcessFdsDocumentUrl(b);

                // we can compare URIs only if they differ by slahes
                // so perform a simple string comparison first
                if (a.Equals(b))
                {
                    return true;
                }

                var aa = new Uri(a);
                var bb = new Uri(b);
                // Uri equality ignores case in scheme and host and treats escaped and unescaped
                // forms alike, which the plain string compare does not.
                return (aa.Equals(bb));
            }
            catch (Exception ex)
            {
                Logger.LogDebug("Exception happened when trying to compare two url", ex);
            }

            return false;
        }

        /// <summary>
        /// Check if any DocLocation matches the URL provided in a DocumentDefinition
        /// </summary>
        public static bool AnyDocLocationMatchesUrl(IEnumerable<string> source, string url)
        {
            return source.Any(item => AreTwoLinkingUrlTheSame(item, url));
        }
        /// <summary>
        /// Non-generic overload; every item must be a string or Cast throws InvalidCastException
        /// here.
        /// </summary>
        public static bool AnyDocLocationMatchesUrl(IEnumerable source, string url)
        {
            return source.Cast<string>().Any(item => AreTwoLinkingUrlTheSame(item, url));
        }

        /// <summary>
        /// To Check if any document viewmodel matches the docDefn's location. If it does, return the matching
        /// view model via out-variable "matchedDocument"
        /// </summary>
        public static bool AnyDocumentViewModelMatchesDocDefnLocation(IEnumerable<DocumentViewModel> docs,
            DocDefnWrapper docDefn, out DocumentViewModel matchedDocument)
        {
            // Returns the first matching view model in enumeration order; later matches are not
            // looked at.
            foreach (var docViewModel in docs)
            {
                // PossibleDocLocations is re-evaluated for every document view model.
                if (AnyDocLocationMatchesUrl(docDefn.PossibleDocLocations(), docViewModel.DocumentDefinition.Url))
                {
                    matchedDocument = docViewModel;
                    return true;
                }
            }

            matchedDocument = null;
            return false;
        }

        /// <summary>
        /// To check if url is file URL and return the local path to error is occoured
        /// </summary>
        /// <param name="url">a Url in both file path or http format</param>
        /// <param name="localUrl">output url in the form of local path</param>
        public static bool TryGetLocalFilePath(string url, out string localUrl)
        {
            // Relative paths and other strings Uri cannot parse end up in the catch and return
            // false with an empty path.
            try
            {
                var uri = new Uri(url);
                if (uri.IsFile)
                {
                    localUrl = uri.LocalPath;
                    return true;
                }
                // Non-file URIs such as http give false with an empty path, so callers fall back
                // to the raw URL.
                localUrl = string.Empty;
                return false;
            }
            catch (Exception ex)
            {
                localUrl = string.Empty;
                Logger.LogDebug("Failed to convert path: " + url + " to Uri", ex);
                return false;
            }
        }


        /// <summary>
        /// To check if any document view model matching main Url of an IDocumentDefinition
        /// </summary>
        public static bool AnyDocumentViewModelMatchesDocumentLocation(
            IEnumerable<DocumentViewModel> docs,
            IDocumentDefinition newDoc, out DocumentViewModel matchedDocument)
        {
            var url = newDoc.Url;
            foreach (var docViewModel in docs)
            {
                if (url.Equals(docViewModel.DocumentDefinition.Url, StringComparison.OrdinalIgnoreCase))
                {
                    matchedDocument = docViewModel;
                    return true;
                }

                string localUrl;
                if (!TryGetLocalFilePath(docViewModel.DocumentDefinition.Url, out localUrl))
                {
                    localUrl = docViewModel.DocumentDefinition.Url;
                }
                
                if (DMLinkLibB.iLocation.URLsMatch(url, localUrl))
                {
                    matchedDocument = docViewModel;
                    return true;
                }
                if (newDoc.AddressBarString.Equals(docViewModel.DocumentDefinition.AddressBarString, StringComparison.OrdinalIgnoreCase))
                {
                    matchedDocument = docViewModel;
                    return true;
                }
            }

            matchedDocument = null;
            return false;
        }
    }
}
