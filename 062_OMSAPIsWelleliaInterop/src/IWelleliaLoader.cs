using System;
using System.Runtime.InteropServices;
using System.Runtime.Remoting;

namespace OMSAPIs.WelleliaInterop
{
	/// <summary>
	/// An interface that handles the loading of the Wellelia API assembly.
	/// </summary>
	[ComVisible(true)]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[Guid("4DB71FA4-B361-48F3-8EC4-A6B70ED2259E")]
	public interface IWelleliaLoader
	{
		/// <summary>
		/// The host passes the same base location here and to StartAPI; errors are reported through
		/// errMsg only by StartAPI and LoadOrders.
		/// </summary>
		void LoadWelleliaAssembly(string baseLocation);
		void StartAPI(string baseLocation, out string errMsg);
		/// <summary>
		/// Returns the result XML in retXml, or an error message in errMsg.
		/// </summary>
		void LoadOrders(string xml, out string retXml, out string errMsg);
		void FetchMappingIDS(out string[] retIDS);
		void CleanupAPI();
	}
}
