/*
 * Wraps a native authentication library that is loaded at runtime and exposes its exported
 * functions as managed methods. The constructor finds the library's path in the user's current
 * config under a key chosen by process bitness, then loads it. Each public method looks up one
 * export by name with GetProcAddress, turns it into a delegate of the matching signature from
 * Delegates, and calls it. Server calls add a path to the login services base URL and cast the
 * native integer result to HttpStatusCode. Read methods size a StringBuilder through a ref size
 * argument, and all methods share the one library handle, which the finalizer frees.
 */
using System;
using System.Net;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;


namespace PelvaRio
{

    /// <summary>
    /// Signatures for the library's exports, all Cdecl. Only the parameters marked LPWStr go as
    /// UTF-16; the other strings use the attribute's default ANSI marshaling. Returns marked I1 are
    /// one-byte booleans, while an unmarked bool return is read as a four-byte Win32 BOOL.
    /// </summary>
    internal class Delegates
    {
        /// <summary>
        /// The ref bool is marshaled as a single byte, so the native side can set it to report a
        /// proxy authentication failure separately from the returned status code.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int CheckProxyAuthentication ([MarshalAs(UnmanagedType.LPWStr)] string url,
            [MarshalAs(UnmanagedType.I1)] ref bool proxyAuthenticationFailure,
            [MarshalAs(UnmanagedType.LPWStr)]string proxyUserName,
            [MarshalAs(UnmanagedType.LPWStr)]string proxyPassword
        );

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool ExchangeAuthorizationCode(string code, string codeVerifier, string redirectUri);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool GetFriendlyDeviceName (StringBuilder deviceID, ref int size);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int GetKeyCounter([MarshalAs(UnmanagedType.LPWStr)] string url,
                              string userID,
                              string username,
                              string serial,
                              string passcode
                              );

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int GetUserSerials([MarshalAs(UnmanagedType.LPWStr)]string url,
                              string userID,
                              string passcode,
                              StringBuilder buffer,
                              int bufferSize);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool IsOAuthEnabled();

        /// <summary>
        /// The native side fills the buffer with the credentials text and writes the needed size
        /// back through size. It returns false when the buffer given is too small.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        [return: MarshalAs(UnmanagedType.I1)]
        internal delegate bool ReadCredentials(StringBuilder json, ref int size);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        [return: MarshalAs(UnmanagedType.I1)]
        internal delegate bool ReadDeviceID(StringBuilder deviceID, ref int size);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int ResyncCounter([MarshalAs(UnmanagedType.LPWStr)] string url,
                              string userID,
                              string username,
                              string serial,
                              string passcode
                              );

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void SaveBelreVoCredentials(string userName, string serial);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void SaveProxyCredentials(string username, string password);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate void SaveSocksCredentials(string username, string password);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate int SendPasscodeForUserId ([MarshalAs(UnmanagedType.LPWStr)]string url, string userID,
            string proxyUserName,
            string proxyPassword);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool WriteDeviceID(string deviceID);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate bool WriteTokens(string access, string refresh);
    }

    /// <summary>
    /// Every method resolves its export again on each call rather than caching delegates, so only
    /// the library handle is shared.
    /// </summary>
    public class AuthenticationServiceCaller
    {
        [DllImport("kernel32.dll")]
        private static extern IntPtr LoadLibrary(string dllToLoad);

        [DllImport("kernel32.dll")]
        private static extern IntPtr GetProcAddress(IntPtr hModule, string procedureName);

        [DllImport("kernel32.dll")]
        private static extern bool FreeLibrary(IntPtr hModule);

        /// <summary>
        /// Handle from LoadLibrary. It is set once in the constructor and is used by every call
        /// until the finalizer frees it.
        /// </summary>
        private readonly IntPtr _dllPointer;

        public AuthenticationServiceCaller()
        {
            BelreVo.Interop.OnlineComponentsAPI.ConfigFileClass configFile =
                new BelreVo.Interop.OnlineComponentsAPI.ConfigFileClass();
            // The config must be loaded before GetFullPathFromGuid can resolve the library path.
            configFile.LoadFromUsersCurrentConfig(true);
            // A 64-bit process can only load a 64-bit library and a 32-bit process a 32-bit one,
            // so each bitness has its own config key.
            string _AuthenticationDllKey = Environment.Is64BitProcess ?
                "{C23A9FBD-C223-4F6D-B14A-B8786F47B3AC}" : "{7BBE237F-8604-470C-AC94-405622DD6D07}";
            var fullPath = configFile.GetFullPathFromGuid(_AuthenticationDllKey);
            _dllPointer = LoadLibrary(fullPath);
        }   
  
        /// <summary>
        /// Returns the native status code as an HttpStatusCode. The flag passed by reference may be
        /// changed by the native call.
        /// </summary>
        public HttpStatusCode CheckWebProxyAuthentication (ref bool proxyAuthenticationFailure, string proxyUserName, string proxyPassword)
        {
            Delegates.CheckProxyAuthentication CheckWebProxyProxyCallback =
                (Delegates.CheckProxyAuthentication)Marshal.GetDelegateForFunctionPointer(GetProcAddress(_dllPointer, @"CheckProxyAuthentication"), typeof(Delegates.CheckProxyAuthentication));
            
            // Each server call builds its URL from the base URL plus a fixed path. The proxy check
            // and the serials query use the same path.
            string url = Utils.GetLoginServicesBaseUrl() + @"/otp/apps/workstation";
            return (HttpStatusCode) CheckWebProxyProxyCallback(url, ref proxyAuthenticationFailure, proxyUserName, proxyPassword);
        }

        /// <summary>
        /// The proxy user name defaults to an empty string and the password to null. The
        /// SecureString is turned into a plain string only at the point of the native call.
        /// </summary>
        public HttpStatusCode GeneratePasscodeForUserId( string userID, string proxyUserName="", SecureString proxyPassword=null)
        {
            Delegates.SendPasscodeForUserId SendPasscodeForUserIdDelegateCallback = (Delegates.SendPasscodeForUserId)Marshal.GetDelegateForFunctionPointer
            (GetProcAddress(_dllPointer, @"SendPasscodeForUserId"), typeof(Delegates.SendPasscodeForUserId));
            string url = Utils.GetLoginServicesBaseUrl() + @"/otp/apps/workstation/passcodes";
            return (HttpStatusCode)SendPasscodeForUserIdDelegateCallback(url, userID, proxyUserName, PasswordHelper.ConvertToUnsecureString(proxyPassword));
        }

        /// <summary>
        /// The caller owns the buffer and must pass its capacity as bufferSize, so the native side
        /// knows how much it may write.
        /// </summary>
        public HttpStatusCode GetManageableUserSerials (string userID, string passcode, StringBuilder buffer, int bufferSize)
        {
            Delegates.GetUserSerials GetUserSerialsDelegateCallback = (Delegates.GetUserSerials)Marshal.GetDelegateForFunctionPointer(GetProcAddress(_dllPointer, @"GetManageableUserSerials"), typeof(Delegates.GetUserSerials));
            string url = Utils.GetLoginServicesBaseUrl() + @"/otp/apps/workstation";
            return (HttpStatusCode)GetUserSerialsDelegateCallback(url, userID, passcode, buffer, bufferSize);
        }

        /// <summary>
        /// GenerateKeyCounter and ResyncKeyCounter take the same arguments and URL and differ only
        /// in the export they call.
        /// </summary>
        public HttpStatusCode GenerateKeyCounter(string userID, string username, string serial, string passcode)
        {
            Delegates.GetKeyCounter GetKeyCounterDelegateCallback = (Delegates.GetKeyCounter)Marshal.GetDelegateForFunctionPointer
            (GetProcAddress(_dllPointer, @"GetKeyCounter"),
                typeof(Delegates.GetKeyCounter));
            string url = Utils.GetLoginServicesBaseUrl() + @"/otp/apps/workstation/devices";
            return (HttpStatusCode)GetKeyCounterDelegateCallback(url, userID, username, serial, passcode);
        }

        public HttpStatusCode ResyncKeyCounter(string userID, string username, string serial, string passcode)
        {
            Delegates.ResyncCounter ResyncCounterDelegateCallback = (Delegates.ResyncCounter)Marshal.GetDelegateForFunctionPointer(
                GetProcAddress(_dllPointer, @"ResyncKeyCounter"),
                typeof(Delegates.ResyncCounter));
            string url = Utils.GetLoginServicesBaseUrl() + @"/otp/apps/workstation/devices";
            return (HttpStatusCode)ResyncCounterDelegateCallback(url, userID, username, serial, passcode);
        }

        /// <summary>
        /// Passes a user name and serial to the SaveBelreVoCredentials export and returns nothing,
        /// so the caller gets no success result.
        /// </summary>
        public void SaveAdvancedCredentials(string username, string serial)
        {
            Delegates.SaveBelreVoCredentials SaveBelreVoProxyCredentialsDelegateCallback =
            (Delegates.SaveBelreVoCredentials)Marshal.GetDelegateForFunctionPointer
            (GetProcAddress(_dllPointer, @"SaveBelreVoCredentials"),
                typeof(Delegates.SaveBelreVoCredentials));
            SaveBelreVoProxyCredentialsDelegateCallback(username, serial);
        }

        /// <summary>
        /// Uses a two-call size query to return the credentials text.
        /// </summary>
        public string ReadCredentialsFromFile()
        {
            var buffersize = 0;
            Delegates.ReadCredentials ReadCredentialsDelegateCallback =
                (Delegates.ReadCredentials)Marshal.GetDelegateForFunctionPointer
                (GetProcAddress(_dllPointer, @"ReadCredentials"),
                    typeof(Delegates.ReadCredentials));
            // With a zero-capacity buffer, the first call is expected to fail and report the
            // needed size. For example, if it sets buffersize to 120, capacity becomes 120 and the
            // second call fills the buffer.
            var stringBuilder = new StringBuilder(buffersize);
            var ok = ReadCredentialsDelegateCallback(stringBuilder, ref buffersize);
            if (!ok)
            {
                stringBuilder.Capacity = buffersize;
                // The result of the second call is not checked, so whatever the buffer holds
                // afterwards is returned.
                ReadCredentialsDelegateCallback(stringBuilder, ref buffersize);
            }
            return stringBuilder.ToString();
        }

        /// <summary>
        /// SaveProxyCrendentials and SaveSocksCrendentials pass user name and password as plain
        /// strings to separate exports.
        /// </summary>
        public void SaveProxyCrendentials(string username, string password)
        {  
            Delegates.SaveProxyCredentials SaveProxyCredentialsDelegateCallback = (Delegates.SaveProxyCredentials)Marshal.GetDelegateForFunctionPointer(GetProcAddress(_dllPointer, @"SaveProxyCredentials"),
                typeof(Delegates.SaveProxyCredentials));
            SaveProxyCredentialsDelegateCallback(username, password);
        }

        public void SaveSocksCrendentials(string username, string password)
        {
            Delegates.SaveSocksCredentials SaveSocksCredentialsDelegateCallback = (Delegates.SaveSocksCredentials)Marshal.GetDelegateForFunctionPointer(GetProcAddress(_dllPointer, @"SaveSocksCredentials"),
                typeof(Delegates.SaveSocksCredentials));
            SaveSocksCredentialsDelegateCallback(username, password);
        }

        public string GetDeviceID()
        {
            
            Delegates.ReadDeviceID ReadDeviceIDDelegateCallback = (Delegates.ReadDeviceID)Marshal.GetDelegateForFunctionPointer(
                GetProcAddress(_dllPointer, @"ReadDeviceID"), 
                typeof(Delegates.ReadDeviceID));

            // Starts with a 37-character buffer and retries once only if the native side asks for
            // a different size.
            int buffersize = 37;
            var stringBuilder = new StringBuilder(buffersize);
            if (!ReadDeviceIDDelegateCallback(stringBuilder, ref buffersize))
            {
                // If the call fails but leaves the size at 37, a larger buffer would not help, so
                // an empty string is returned.
                if (buffersize == 37) return string.Empty;

                // For example, a reported size of 64 raises the capacity to 64 for the second
                // call. If that call also fails, an empty string is returned.
                stringBuilder.Capacity = buffersize;
                if (!ReadDeviceIDDelegateCallback(stringBuilder, ref buffersize)) return string.Empty;
            }

            return stringBuilder.ToString();
        }

        public bool SetDeviceID (string deviceID)
        {
            // The native boolean result is returned as it is, with true meaning the export
            // reported success.
            Delegates.WriteDeviceID SetDeviceIDDelegateCallback = (Delegates.WriteDeviceID)Marshal.GetDelegateForFunctionPointer(GetProcAddress(_dllPointer, @"WriteDeviceID"),
                typeof(Delegates.WriteDeviceID));
            return SetDeviceIDDelegateCallback(deviceID);
        }

        public string GetFriendlyDeviceName()
        {
            Delegates.GetFriendlyDeviceName GetFriendlyDeviceNameDelegateCallback = (Delegates.GetFriendlyDeviceName)Marshal.GetDelegateForFunctionPointer(
                GetProcAddress(_dllPointer, @"GetFriendlyDeviceName"), 
                typeof(Delegates.GetFriendlyDeviceName));

            int buffersize = 0;
            var stringBuilder = new StringBuilder(buffersize);
            // A failed first call leading to a retry only when a non-zero size came back. If the
            // size is still 0, the empty builder is returned and gives an empty string.
            if (!GetFriendlyDeviceNameDelegateCallback(stringBuilder, ref buffersize) && buffersize != 0)
            {
                stringBuilder.Capacity = buffersize;
                GetFriendlyDeviceNameDelegateCallback(stringBuilder, ref buffersize);
            }

            return stringBuilder.ToString();
        }

        /// <summary>
        /// Passes the access and refresh tokens to the native side to store and returns its success
        /// flag.
        /// </summary>
        public bool WriteTokens (string access, string refresh)
        {
            Delegates.WriteTokens  WriteTokensDelegateCallback =
                (Delegates.WriteTokens)Marshal.GetDelegateForFunctionPointer
                (GetProcAddress(_dllPointer, @"WriteTokens"),
                    typeof(Delegates.WriteTokens));
            return WriteTokensDelegateCallback(access, refresh);
        }

        /// <summary>
        /// Passes the authorization code, code verifier and redirect URI to the native side, which
        /// performs the exchange. Only a success flag comes back.
        /// </summary>
        public bool ExchangeAuthorizationCode(string code, string codeVerifier, string redirectUri)
        {
            Delegates.ExchangeAuthorizationCode exchangeAuthorizationCodeDelegateCallback =
             (Delegates.ExchangeAuthorizationCode)Marshal.GetDelegateForFunctionPointer
             (GetProcAddress(_dllPointer, @"ExchangeAuthorizationCode"),
                 typeof(Delegates.ExchangeAuthorizationCode));
            return exchangeAuthorizationCodeDelegateCallback(code, codeVerifier, redirectUri);
        }

        /// <summary>
        /// Whether OAuth is enabled is decided by the native library, and this method just relays
        /// the answer.
        /// </summary>
        public bool IsOAuthEnabled()
        {
            Delegates.IsOAuthEnabled isOAuthEnabledDelegationCallback =
                (Delegates.IsOAuthEnabled)Marshal.GetDelegateForFunctionPointer
                (GetProcAddress(_dllPointer, @"IsOAuthEnabled"),
                    typeof(Delegates.IsOAuthEnabled));
            return isOAuthEnabledDelegationCallback();
        }

        /// <summary>
        /// The library is released only when the garbage collector finalizes this object, so the
        /// timing depends on the collector. No delegates are kept between calls, so none outlive
        /// the handle through this class.
        /// </summary>
        ~AuthenticationServiceCaller()
        {
           FreeLibrary(_dllPointer);
        }
    }
}
