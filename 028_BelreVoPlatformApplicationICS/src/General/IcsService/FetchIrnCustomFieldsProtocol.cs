using System;
using System.ComponentModel.Composition;
using BelreVo.Platform.Application.ICS.Application.Composition;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Application.ICS.General.IcsService
{
	/// <summary>
	/// Logic for processing a FetchIrnCustomFields request.
	/// </summary>
	[PartCreationPolicy(CreationPolicy.Shared)]
	[Export(typeof(FetchIrnCustomFieldsProtocol))]
	public class FetchIrnCustomFieldsProtocol
	{
		/// <summary>
		/// This field is static, so the most recently constructed instance provides the factory for
		/// getIrnCustomFields.
		/// </summary>
		private static IServiceProtocolFactory _protocolFactory;

		/// <summary>
		/// Initializes a new instance of the FetchIrnCustomFieldsProtocol class.
		/// </summary>
		/// <param name="serviceProtocolFactory">The service protocol factory.</param>
		[ImportingConstructor]
		public FetchIrnCustomFieldsProtocol([TORVOZOProtocolFactory]IServiceProtocolFactory serviceProtocolFactory)
		{
			if (serviceProtocolFactory == null)
			{
				throw new ArgumentNullException(nameof(FetchIrnCustomFieldsProtocol));
			}

			_protocolFactory = serviceProtocolFactory;
		}

		/// <summary>
		/// fetch the IRN custom fields from the ICS service.
		/// </summary>
		/// <returns>The IRN custom fields.</returns>
		public static string getIrnCustomFields()
		{
			// Returns null until MEF has constructed this part at least once.
			if (_protocolFactory == null)
			{
				return null;
			}

			var p = _protocolFactory.CreateProtocol<FetchIrnCustomFieldsResponse>();
			var request = new FetchIrnCustomFieldsRequest();
			var response = p.Execute(request);

			string ret = null;

			// Only Failure is logged. Any other non-success status returns null silently.
			switch (response.Status)
			{
				case IcsServiceStatus.Success:
					ret = response.IrnCustomFields;
					break;

				case IcsServiceStatus.Failure:
					// Something's not working - log it.
					Log.Error(
						$@"ICS Service Request 'FetchIrnCustomFieldsProtocol' failed, Message: {
							response.Exception ?? new InvalidOperationException(response.Message)
						} Status: {response.Status}");
					break;
			}

			return ret;
		}
	}
}
