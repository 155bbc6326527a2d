/*
 * Holds the shared state for a chart's identifier handling: an ID-locked flag and a graph-all-mode
 * flag, each an observable property. Subclasses supply the primary identifier state and the action
 * that applies a new one. The identifier symbol service is looked up from the service provider on
 * each call and skipped when absent. Exporting identifiers depends only on the lock flag.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Services;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes
{
	public abstract class BaseChartIdentifierManager : ModelObject
	{
		public const string IsGraphAllModePropertyName = "IsGraphAllMode";
		public const string IsIDLockedPropertyName = "IsIDLocked";

		private readonly ITemplateVariableState _state;
		private readonly IServiceProvider _services;
		private readonly Action _setTravellingIdsAction;

		private readonly ObservableProperty<bool> _isIdLocked;


		/// <summary>
		/// Protected so that subclasses, which may override IsGraphAllMode, can reach the
		/// underlying observable property directly.
		/// </summary>
		protected readonly ObservableProperty<bool> _isGraphAllMode;

		public abstract IdentifiersState PrimaryIdentifiersState { get; }

		public abstract IEnumerable<string> NonPrimaryGraphedIdentifiers { get; }

		/// <summary>
		/// Applies the new state through the subclass action first, then optionally runs the
		/// travelling-identifiers action passed to the constructor. That action therefore sees the
		/// state that has just been set.
		/// </summary>
		public void SetPrimaryIdentifiersState(IdentifiersState state, bool setTravellingIdentifiers)
		{
			Contract.Assert(SetPrimaryIdStateAction != null);
			SetPrimaryIdStateAction(state);

			if ( setTravellingIdentifiers )
			{
				_setTravellingIdsAction();
			}
		}

		protected abstract Action<IdentifiersState> SetPrimaryIdStateAction { get; }

		public bool IsIdLocked
		{
			get { return _isIdLocked.Value; }
			set { _isIdLocked.Value = value; }
		}

		public virtual bool IsGraphAllMode
		{
			get { return _isGraphAllMode.Value; }
			set { _isGraphAllMode.Value = value;}
		}

		/// <summary>
		/// Throws every time it is called, so subclasses can call it from a setter to refuse a
		/// change while the identifiers are locked.
		/// </summary>
		protected void OnLockedIDSetAttempt()
		{
			throw new InvalidOperationException("Tried to set primary identifier state while locked");
		}

		/// <summary>
		/// Identifiers are exported whenever the lock is off, whatever the graph-all mode.
		/// </summary>
		public bool IsExportingIdentifiers
		{
			get { return !IsIdLocked; }
		}

		private bool IsImportingIdentifiers
		{
			get { return !IsIdLocked && !IsGraphAllMode; }
		}

		/// <summary>
		/// Called when the chart changes to save any required identifiers to the shared service
		/// </summary>
		public void ExportIdentifierState(ICS_Chart oldChart)
		{
			// A provider without the symbol service makes the export a silent no-op.
			var service = _services.GetService<ISymbolService>();
			if ( service != null )
			{
				service.ExportPreviousChartIdentifierState(oldChart);
			}
		}

		/// <summary>
		/// Imports identifiers, or returns Empty if no service is available
		/// </summary>
		private IdentifiersState GetImportedIdState(ChartType newChartType)
		{
			var service = _services.GetService<ISymbolService>();
			if ( service != null )
			{
				return service.GetImportIdentfiers(newChartType);
			}

			return IdentifiersState.Empty;
		}

		/// <summary>
		/// Null state or services throw ArgumentNullException at once, while a null
		/// travelling-identifiers action is checked only by a code contract. Both flag properties
		/// start as false.
		/// </summary>
		protected BaseChartIdentifierManager(ITemplateVariableState state, IServiceProvider services, Action setTravellingIdsAction)
		{
			if (null == state)
			{
				throw new ArgumentNullException("state");
			}
			if (null == services)
			{
				throw new ArgumentNullException("services");
			}
			Contract.Requires(setTravellingIdsAction != null);

			_setTravellingIdsAction = setTravellingIdsAction;
			_services = services;
			_state = state;

			_isGraphAllMode = CreateProperty(IsGraphAllModePropertyName, false);
			_isIdLocked = CreateProperty(IsIDLockedPropertyName, false);
		}
	}
}
