using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Both entry points share one name. Callers choose the method matching the bitness of the
    /// current process, since a native module only loads into a process of the same bitness.
    /// </summary>
    public static class CredentialsApi
    {
        /// <summary>
        /// Calls into the CredentialsService.fvm module to retrieve the username and password credentials.
        /// </summary>
        /// <param name="username"></param>
        /// <param name="password"></param>
        [DllImport("CredentialsService.fvm", EntryPoint = "GetHttpProxyCredentials", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetHttpProxyCredentials([MarshalAs(UnmanagedType.BStr)] ref string username, [MarshalAs(UnmanagedType.BStr)] ref string password);

        [DllImport("CredentialsService_x64.fvm", EntryPoint = "GetHttpProxyCredentials", CallingConvention = CallingConvention.Cdecl)]
        public static extern void GetHttpProxyCredentialsx64([MarshalAs(UnmanagedType.BStr)] ref string username, [MarshalAs(UnmanagedType.BStr)] ref string password);
    }
}
