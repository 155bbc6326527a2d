using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
	/// <summary>
	/// Manages technical parameters at the series level
	/// </summary>
	public class SeriesTechnicalParameterManager : ModelObject, ITechnicalParametersManager
	{
		public const string SeriesTechnicalParameterManagerProperty = "SeriesTechnicalParameters";
		public const string GroupTechnicalParameterManagerProperty = "SeriesGroupTechnicalParameters";

		private readonly ObservableListionaryProperty<string, string> _parameters;
		private readonly TechnicalParametersDefinition _technicalParametersDefinition;
		/// <summary>
		/// When set, group values override this series' own values in GetParameterList.
		/// </summary>
		private readonly ObservableProperty<GroupTechnicalParameterManager> _groupTechnicalParameter;

		/// <summary>
		/// Gets the technical parameters definition.
		/// </summary>
		/// <value>
		/// The technical parameters definition.
		/// </value>
		public TechnicalParametersDefinition TechnicalParametersDefinition
		{
			get { return _technicalParametersDefinition; }
		}

		/// <summary>
		/// Gets or sets the group technical parameter.
		/// </summary>
		/// <value>
		/// The group technical parameter.
		/// </value>
		public GroupTechnicalParameterManager GroupTechnicalParameter
		{
			get
			{
				return _groupTechnicalParameter.Value;
			}

			set
			{
				// if we are un-setting the group param we must sync
				if (value == null && _groupTechnicalParameter.Value != null)
				{
					foreach (var item in _groupTechnicalParameter.Value.GetParameterList())
					{
						_parameters[item.Key] = item.Value;
					}
				}

				_groupTechnicalParameter.Value = value;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SeriesTechnicalParameterManager"/> class.
		/// </summary>
		/// <param name="defs">The defs.</param>
		/// <param name="wrapper">The wrapper.</param>
		/// <param name="group">The group.</param>
		public SeriesTechnicalParameterManager(TechnicalParametersDefinition defs, ControllerStateWrapper wrapper, GroupTechnicalParameterManager group = null)
		{
			Contract.Requires(defs != null);
			Contract.Requires(wrapper != null);

			_technicalParametersDefinition = defs;
			_groupTechnicalParameter = CreateProperty(GroupTechnicalParameterManagerProperty, group);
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
			_parameters = CreateListionary(SeriesTechnicalParameterManagerProperty, parameters);
		}

		/// <summary>
		/// Gets the parameter list.
		/// </summary>
		/// <returns></returns>
		public Dictionary<string, string> GetParameterList()
		{
			// Group values are applied last, so they win. Example: series Periods=14, group
			// Periods=20 returns 20.
			var ret = new Dictionary<string, string>(_parameters.ToDictionary(t => t.Key, t => t.Value));

			if (_groupTechnicalParameter.Value != null)
			{
				_groupTechnicalParameter.Value.GetParameterList().ToList().ForEach(x =>
				{
					ret[x.Key] = x.Value;
				});
			}
			return ret;
		}

		/// <summary>
		/// Sets the tech parameters.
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
