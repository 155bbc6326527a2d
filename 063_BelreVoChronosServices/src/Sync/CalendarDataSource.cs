/*
 * Opens a remote calendar feed as a text reader in one of two ways: a direct .NET web request for
 * webcal URLs, or a fetch through the Fuel service that returns the calendar text in memory. Both
 * methods are static and hold no fields. Each failure is logged and reported by returning null,
 * not by throwing.
 */
using System;
using System.IO;
using System.Net;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Chronos.Services.Properties;

namespace BelreVo.Chronos.Services.Sync
{
    internal static class CalendarDataSource
    {
        private const string WebcalSchema = "webcal://";
        private const string HttpsSchema = "https://";
        private const string ExpectedExtension = ".ics";
        private const string WebRequestProtocolRegistryKey = "WebRequestProtocol";

        /// <summary>
        /// Method to create a stream using WebRequests from the .NET framework.
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static StreamReader OpenViaDotNet(string url)
        {
            Stream stream;
            try
            {
                if (!url.StartsWith(WebcalSchema))
                {
                    OfficeLogger.Error("Unsupport schema");
                    return null;
                }

                string webRequestProtocol = RegistryHelper.GetRegistryStringSetting(
                    Resources.OutlookSidebarSettingRegistryPath, WebRequestProtocolRegistryKey, HttpsSchema);


                url = url.Replace(WebcalSchema, webRequestProtocol.ToLower());

                WebRequest request = WebRequest.Create(url);
                IWebProxy proxy = request.Proxy;
                // Proxy credentials are looked up only when the request really goes through the
                // proxy; the bitness check picks the matching native credentials call.
                if (proxy.IsBypassed(request.RequestUri) == false)
                {
                    try
                    {
                        string username = null;
                        string password = null;
                        if (Environment.Is64BitProcess)
                        {
                            CredentialsApi.GetHttpProxyCredentialsx64(ref username, ref password);
                        }
                        else
                        {
                            CredentialsApi.GetHttpProxyCredentials(ref username, ref password);
                        }
                        proxy.Credentials = new NetworkCredential(username, password);
                    }
                    catch (Exception e)
                    {
                        OfficeLogger.Error("Proxy credentials cannot be found: ", e);
                        //Do nothing; should just try with no credentials.  Will handle 407 errror, if need be
                    }
                }

                // This edits the process-wide protocol set, so it affects every later request in
                // the process: SSL 3 and TLS 1.0 are removed, then TLS 1.1 and 1.2 are added.
                ServicePointManager.SecurityProtocol &= ~(SecurityProtocolType.Ssl3 | SecurityProtocolType.Tls);
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                stream = request.GetResponse().GetResponseStream();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(string.Format("Request {0} failed: {1}", url, e));
                return null;
            }

            if (stream == null)
            {
                return null;
            }

            return new StreamReader(stream);
        }

        /// <summary>
        /// Method to create a stream using the Fuel Service.
        /// </summary>
        /// <param name="url"></param>
        /// <returns></returns>
        public static StreamReader OpenViaFuelService(string url)
        {
            Stream stream = null;
            try
            {
                ChronosSyncData chronosSyncData =
                    ServiceManager.GetChronosSyncData(new ChronosSyncDataArgs(url));
                // The calendar text is turned into UTF-8 bytes so this path returns the same
                // StreamReader shape as the web path. A null result or null CalendarData throws
                // here and ends in the logged null return.
                stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(chronosSyncData.CalendarData));
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }

            if (stream != null)
            {
                return new StreamReader(stream);
            }

            return null;
        }
    }
}
