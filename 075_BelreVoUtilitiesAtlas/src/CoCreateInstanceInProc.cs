using System;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
	public class CoCreateInstanceInProc
	{
	    [DllImport("ole32.dll")]
	    private static extern int CoCreateInstance(ref Guid rclsid, IntPtr pUnkOuter, uint dwClsContext, ref Guid riid, out IntPtr ppv);

	    // ReSharper disable once InconsistentNaming
	    private const uint CLSCTX_INPROC_SERVER = 1;

	    /// <summary>
	    /// Creates the COM class in-process only and returns a runtime callable wrapper; the caller
	    /// must release it with ReleaseComObject.
	    /// </summary>
	    public static T Create<T>(Guid clsid)
	    {
	        var iid = typeof(T).GUID;
	        var curPtr = IntPtr.Zero;
	        // A failing HRESULT throws before any pointer needs releasing.
	        Marshal.ThrowExceptionForHR(CoCreateInstance(ref clsid, IntPtr.Zero, CLSCTX_INPROC_SERVER, ref iid, out curPtr));
	        try
	        {
	            return (T)Marshal.GetObjectForIUnknown(curPtr);
	        }
	        finally
	        {
	            if (curPtr != IntPtr.Zero)
	            {
	                // GetObjectForIUnknown adds its own reference, so the raw pointer from
	                // CoCreateInstance is released here either way.
	                Marshal.Release(curPtr);
	            }
	        }
	    }
	}
}
