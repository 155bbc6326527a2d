using System;
using System.Linq;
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
	    /// must release it with ReleaseComObject. Where the process has no COM runtime (ole32), the
	    /// program's own class of that id, beside the interface or in another loaded assembly (one that
	    /// names the class for its id), is made directly: no COM object.
	    /// </summary>
	    public static T Create<T>(Guid clsid)
	    {
	        var iid = typeof(T).GUID;
	        var curPtr = IntPtr.Zero;
	        int hresult;
	        try
	        {
	            hresult = CoCreateInstance(ref clsid, IntPtr.Zero, CLSCTX_INPROC_SERVER, ref iid, out curPtr);
	        }
	        catch (DllNotFoundException)
	        {
	            return (T)Activator.CreateInstance(new[] { typeof(T).Assembly }.Concat(AppDomain.CurrentDomain.GetAssemblies())
	                .Select(assembly => ClassOfId(assembly, clsid))
	                .First(type => type != null));
	        }
	        // A failing HRESULT throws before any pointer needs releasing.
	        Marshal.ThrowExceptionForHR(hresult);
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

	    /// <summary>
	    /// The assembly's public class of that id; null when it has none, or its types can't be read here.
	    /// </summary>
	    private static Type ClassOfId(System.Reflection.Assembly assembly, Guid clsid)
	    {
	        try
	        {
	            return Array.Find(assembly.GetExportedTypes(), t => t.IsClass && t.GUID == clsid);
	        }
	        catch (Exception)
	        {
	            return null;
	        }
	    }
	}
}
