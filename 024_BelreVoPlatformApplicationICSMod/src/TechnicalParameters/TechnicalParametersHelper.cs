using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Resources;
using GalaSoft.MvvmLight.Messaging;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
	/// <summary>
	/// Defines the TechnicalParametersHelper
	/// </summary>
	public static class TechnicalParametersHelper
	{
		/// <summary>
		/// Technicals the parameters existance check.
		/// </summary>
		/// <param name="tParams">The t parameters.</param>
		/// <param name="wrapper">The wrapper.</param>
		/// <returns></returns>
		public static bool TechnicalParametersExistanceCheck(TechnicalParametersDefinition tParams, ControllerStateWrapper wrapper)
		{
			Contract.Requires(tParams != null);
			Contract.Requires(wrapper != null);

			var value = string.Empty;
			foreach (var item in tParams.TechnicalParameters)
			{
				if (!wrapper.TryResolveTechnicalParameters(item, out value))
				{
					return false;
				}
			}
			return true;
		}

		/// <summary>
		/// Technicals the parameters existance check.
		/// </summary>
		/// <param name="tParams">The t parameters.</param>
		/// <param name="wrapper">The wrapper.</param>
		/// <param name="messenger">The messenger.</param>
		/// <param name="logger">The logger.</param>
		/// <param name="seriesID">The series identifier.</param>
		/// <returns></returns>
		public static bool CheckTechnicalParameters(this TechnicalParametersDefinition tParams, ControllerStateWrapper wrapper, IMessenger messenger, ILog logger, string seriesID)
		{
			Contract.Requires(tParams != null);
			Contract.Requires(wrapper != null);
			Contract.Requires(messenger != null);
			Contract.Requires(logger != null);

			var result = TechnicalParametersExistanceCheck(tParams, wrapper);

			if (!result)
			{
				logger.ErrorFormat("Technical Parameter(s) not valid for series:{0}.", seriesID);
				messenger.Send(new TechnicalParametersErrorMessage(string.Format(ModelStrings.NonExistantTechnicalParameterErrorMessage, seriesID)));
			}

			return result;
		}
	}
}
