using System;
using System.ComponentModel.Composition;
using BelreVo.Platform.Application.ICS.Application.Composition;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// Logic for processing a ClientMetadata request.
	/// </summary>
	[PartCreationPolicy(CreationPolicy.Shared)]
	[Export(typeof(ClientMetadataProtocol))]
	public class ClientMetadataProtocol
	{
		/// <summary>
		/// This field is static, so the most recently constructed instance sets the factory for
		/// every caller of ParseMetadata.
		/// </summary>
		private static IServiceProtocolFactory _protocolFactory;

		/// <summary>
		/// Initializes a new instance of the ClientMetadataProtocol class.
		/// </summary>
		/// <param name="serviceProtocolFactory">The service protocol factory.</param>
		[ImportingConstructor]
		public ClientMetadataProtocol([TORVOZOProtocolFactory]IServiceProtocolFactory serviceProtocolFactory)
		{
			if (serviceProtocolFactory == null)
			{
				// The reported parameter name is the class name, not the parameter name.
				throw new ArgumentNullException(nameof(ClientMetadataProtocol));
			}

			_protocolFactory = serviceProtocolFactory;
		}

		/// <summary>
		/// Request client metadta from the ICS service.
		/// </summary>
		/// <param name="url">The url string off which to parse.</param>
		/// <returns>The client metadata</returns>
		public static string ParseMetadata(string url)
		{
			// Returns null until MEF has constructed this part at least once.
			if (_protocolFactory == null)
			{
				return null;
			}

			var p = _protocolFactory.CreateProtocol<FetchClientMetadataResponse>();
			var request = new FetchClientMetadataRequest(url);
			var response = p.Execute(request);

			string ret = null;

			// Statuses other than Success and Failure return null without logging, the same result
			// as a failed request.
			switch (response.Status)
			{
				case IcsServiceStatus.Success:
					ret = response.Metadata;
					break;

				case IcsServiceStatus.Failure:
					// Something's not working - log it.
					Log.Error(
						$@"ICS Service Request 'ClientMetadataProtocol' failed, Message: {
							response.Exception ?? new InvalidOperationException(response.Message)
						} Status: {response.Status}");
					break;
			}

			return ret;
		}
	}
}
