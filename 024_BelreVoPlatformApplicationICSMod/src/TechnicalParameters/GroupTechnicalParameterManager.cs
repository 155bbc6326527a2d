using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
	/// <summary>
	/// Manages technical parameters at the group level
	/// </summary>
	public class GroupTechnicalParameterManager : ModelObject, ITechnicalParametersManager
	{
		/// <summary>
		/// Property name under which the parameter listionary is registered for change
		/// notification.
		/// </summary>
		public const string GroupTechnicalParameterManagerProperty = "GroupTechnicalParameters";

		private readonly ObservableListionaryProperty<string, string> _parameters;
		private readonly TechnicalParametersDefinition _technicalParametersDefinition;

		/// <summary>
		/// Gets the technical parameters definition.
		/// </summary>
		/// <value>
		/// The technical parameters definition.
		/// </value>
		public TechnicalParametersDefinition TechnicalParametersDefinition
		{
			get
			{
				return _technicalParametersDefinition;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="GroupTechnicalParameterManager"/> class.
		/// </summary>
		/// <param name="defs">The definition.</param>
		/// <param name="wrapper">The wrapper.</param>
		public GroupTechnicalParameterManager(TechnicalParametersDefinition defs, ControllerStateWrapper wrapper)
		{
			// Every parameter in the definition must resolve from the wrapper, or construction
			// throws ArgumentException; a manager therefore starts with one entry per defined
			// parameter.
			Contract.Requires(defs != null);
			Contract.Requires(wrapper != null);

			_technicalParametersDefinition = defs;
			var parameters = new Dictionary<string, string>();
			foreach (var parameter in _technicalParametersDefinition.TechnicalParameters)
			{
				var value = string.Empty;
				if (!wrapper.TryResolveTechnicalParameters(parameter, out value))
				{
					throw new ArgumentException("Technical Parameter could not be resolved.");
				}
				parameters.Add(parameter, value);
			}
			_parameters = CreateListionary(GroupTechnicalParameterManagerProperty, parameters);
		}

		/// <summary>
		/// Gets the parameter list.
		/// </summary>
		/// <returns></returns>
		public Dictionary<string, string> GetParameterList()
		{
			// Returns a fresh copy, so callers cannot change the stored parameters through it.
			return _parameters.ToDictionary(t => t.Key, t => t.Value);
		}

		/// <summary>
		/// Sets the technical parameters.
		/// </summary>
		/// <param name="techParams">The tech parameters.</param>
		public void SetTechnicalParameter(IDictionary<string, string> techParams)
		{
			Contract.Requires(techParams != null);

			foreach (var value in techParams)
			{
				_parameters[value.Key] = value.Value;
			}
		}
	}
}
