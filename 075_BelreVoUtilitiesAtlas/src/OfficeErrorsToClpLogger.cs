using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// This logger will send error messages only to the CLP service, adding Office specific metadata to the log CNO Event.
	/// </summary>
	public class OfficeErrorsToClpLogger : ErrorsToClpLogger
	{

		[MethodImpl(MethodImplOptions.NoInlining)]
		protected override Dictionary<string, string> GenerateUsageParameters(string applicationName, string applicationVersion,
			Dictionary<string, string> props = null)
		{
			Dictionary<string, string> parameters = props ?? new Dictionary<string, string>();

			// only add "officeProductName" if applicationVersion is set and if it is not already in the dictionary
			if (!parameters.ContainsKey("officeProductName") && !string.IsNullOrEmpty(applicationVersion))
			{
				parameters["officeProductName"] = OfficeVersionName.GetOfficeVersionName(applicationVersion);
			}
			return base.GenerateUsageParameters(applicationName, applicationVersion, parameters);
		}
	}
}
