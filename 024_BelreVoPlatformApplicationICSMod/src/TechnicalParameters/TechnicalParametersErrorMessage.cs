using System.Diagnostics.Contracts;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
	/// <summary>
	/// Represents a TechnicalParameterErrorMessage
	/// </summary>
	public class TechnicalParametersErrorMessage : MessageBase
	{
		/// <summary>
		/// Gets the error description.
		/// </summary>
		/// <value>
		/// The error description.
		/// </value>
		public string ErrorDescription { get; protected set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="TechnicalParametersErrorMessage"/> class.
		/// </summary>
		/// <param name="errorDescription">The error description.</param>
		public TechnicalParametersErrorMessage(string errorDescription)
		{
			// The description must be non-null; receivers can show it without checking.
			Contract.Requires(errorDescription != null);

			this.ErrorDescription = errorDescription;
		}
	}
}
