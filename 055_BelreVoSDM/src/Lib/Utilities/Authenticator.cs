/*
 * Gets a session cookie from the data service and stores it in the WinINet cookie store for the
 * portal address, so WinINet requests in this process carry the session. GetSdmSessionCookie
 * returns the cached cookie for the current environment, or requests a primer page and reads its
 * Set-Cookie header. Cookie strips the Expires attribute from that header, and SetLocalCookie
 * writes what is left. TryEstablishSession runs the whole sequence in a bounded retry loop.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Text;
using EvtaTra.Utilities;
using BelreVo.Interop.DataService;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.Lib.Utilities
{
    public static class Authenticator
    {
        private const string BelreVoCookieUrl = "https://portal.example/";
        private const int InternetCookieHttpOnly = 0x00002000;
        /// <summary>
        /// InternetSetCookieEx returns a cookie state: zero means the call failed and one means the
        /// cookie was accepted. SetLocalCookie treats any larger value as a refusal.
        /// </summary>
        private const uint CookieStateAccept = 0x00000001;
        private const int ErrorNoMoreItems = 259;

        /// <summary>
        /// Process-wide cache with at most one cookie per environment. An expired entry is
        /// overwritten, never removed.
        /// </summary>
        private static readonly Dictionary<EnvironmentManager.EnvironmentType, Cookie> CookieJar = new Dictionary<EnvironmentManager.EnvironmentType, Cookie>();

        [DllImport("wininet.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern bool InternetGetCookieEx(string url, string name, StringBuilder value,
            ref uint bufferSize, int flags, IntPtr reserved);

        [DllImport("wininet.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern uint InternetSetCookieEx(string url, string name, string value,
            uint flags, IntPtr reserved);

        /// <summary>
        /// Any failure to fetch, parse or store the cookie surfaces as an exception. The cookie is
        /// set without its expiry, so WinINet keeps it as a session cookie.
        /// </summary>
        public static void EstablishSession()
        {
            var cookie = GetSdmSessionCookie();
            SetLocalCookie(cookie.DataWithoutExpiry);
        }

        /// <summary>
        /// Returns true on the first successful attempt and logs every failed one. With MaxAttempts
        /// of 3 and two failures, it returns true on the third try. With a setting of zero or less,
        /// it makes no attempt and returns false.
        /// </summary>
        public static bool TryEstablishSession()
        {
            var maxAttempts = SDMUtilities.Utilities.DebugSettings.MaxAttemptsSetUpCookies;

            for (var i = 0; i < maxAttempts; i++)
            {
                try
                {
                    EstablishSession();
                }
                catch (Exception e)
                {
                    Logger.LogError("Unable to establish session", e);
                    continue;
                }

                return true;
            }

            return false;
        }

        private static string GetLastWin32ErrorMessage(int error)
        {
            return new Win32Exception(error).Message;
        }

        /// <summary>
        /// name stays null, so the value string itself, such as "SID=abc;Path=/", carries the
        /// cookie name and its attributes. A failed call throws with the last Win32 error, and a
        /// refused cookie throws with its state.
        /// </summary>
        private static void SetLocalCookie(string value, string name = null)
        {
            var status = InternetSetCookieEx(BelreVoCookieUrl, name, value, InternetCookieHttpOnly, IntPtr.Zero);
            if (status < CookieStateAccept)
            {
                var err = Marshal.GetLastWin32Error();
                throw new ApplicationException(string.Format("InternetSetCookieEx Error: {0} - {1} ", err,
                    GetLastWin32ErrorMessage(err)));
            }

            if (status > CookieStateAccept)
            {
                throw new ApplicationException(string.Format("Cookie not accepted. Status: {0}", status));
            }
        }

        private static Cookie GetSdmSessionCookie()
        {
            var currentEnvironment = EnvironmentManager.GetCurrentEnvironment();
            Cookie cookie;
            if (!CookieJar.TryGetValue(currentEnvironment, out cookie) || cookie.IsExpired)
            {
                var executor = new ExecutorClass();
                var request = executor.CreateRequest("SdmPrimer", "login/sdm-primer.html");
                var response = executor.Execute(request);
                if (!response.RequestSucceeded())
                {
                    throw new ApplicationException(string.Format("DataService request failed: {0}", response.StatusText.Trim()));
                }

                cookie = new Cookie(response.GetHeaderValue("Set-Cookie"));
                CookieJar[currentEnvironment] = cookie;
            }

            return cookie;
        }

        private class Cookie
        {
            private readonly DateTime _expiry;
            private readonly string _originalData;

            public Cookie(string data)
            {
                if (string.IsNullOrEmpty(data))
                {
                    throw new ApplicationException("Cookie data string is null or empty");
                }

                _originalData = data;

                var builder = new StringBuilder(_originalData.Length);
                // Example: "SID=abc; Path=/; Expires=<date>" is rebuilt as "SID=abc;Path=/;", and
                // the trailing semicolon is trimmed below. The match on "Expires" is
                // case-sensitive, so an attribute cased differently stays in the output and is not
                // parsed.
                var cookieComponents = _originalData.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var cookieComponent in cookieComponents)
                {
                    var trimmedCookieComponent = cookieComponent.Trim();

                    var keyVal = trimmedCookieComponent.Split(new[] { '=' }, StringSplitOptions.RemoveEmptyEntries);

                    if (keyVal[0] == "Expires")
                    {
                        _expiry = DateTime.Parse(keyVal[1]);
                    }
                    else
                    {
                        builder.AppendFormat("{0};", trimmedCookieComponent);
                    }
                }

                DataWithoutExpiry = builder.ToString().TrimEnd(new[] { ';' });
            }

            public string DataWithoutExpiry { get; private set; }

            /// <summary>
            /// For a cookie that expires in 30 minutes this is already true. If no Expires was
            /// parsed, the expiry is DateTime.MinValue, so the cookie always counts as expired and
            /// is fetched again on every call.
            /// </summary>
            public bool IsExpired
            {
                get
                {
                    // add safety tolerance of 1h
                    return _expiry.CompareTo(DateTime.Now.AddHours(1)) < 0;
                }
            }
        }

     }
}
