/*
 * Declares the contracts through which library code reaches disk, the network and user settings.
 * IInputOutput covers file, recent-list, hash and fetch operations, ISettings supplies
 * configuration values, and IResponseWrapper exposes the parts of an HTTP response that Fetch
 * returns through its out parameter.
 */
using System;
using System.Collections.Generic;
using System.Net;

namespace BelreVo.TemplateLibrary
{
    internal interface IInputOutput
    {
        void EnsurePathExists(string filename);

        /// <summary>
        /// Gives results only through the out parameters: the new ETag and whether the download
        /// failed.
        /// </summary>
        void HandleCustomRedirection(string url, string localFilename, out string newEtag, out bool failedToDownload);

        // Side effect that we do not test: This writes to disk
        bool SaveFileAs(IResponseWrapper response, string localFilename);

        bool SaveFileAs(string fileContent, string localFilename);
        string ReadAllText(string inputFile);
        bool FileExists(string path);
        bool DeleteFile(string path);

        List<string> GetRecentlyViewed();
        void UpdateRecentlyViewed(string templateKey);
        string CalculateMD5FromFile(string localFilename);
        /// <summary>
        /// The status code is nullable, so a call may yield no code at all.
        /// </summary>
        HttpStatusCode? Fetch(string key, TemplateListManager.Timeout timeout, out IResponseWrapper responseWrapper);
        DateTime LastModification(string inputFile);
    }

    interface ISettings
    {
        int MaxCheckFrequencyInMinutes();
        string CachePath();
        bool DisableRefreshWorbook();
    }

    interface IResponseWrapper
    {
        Array DataAsBinary { get; }
        string Etag { get; }
        string Location { get; }
        string StatusText { get; }
        uint StatusCode { get; }
    }
}
