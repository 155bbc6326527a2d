using System;
using System.ComponentModel.Composition;

using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// A class that dispatches incoming platform plugin events to the proper targets in the
	/// ICS_Model.  Exported to the IcsPluginController.
	/// </summary>
	[PartCreationPolicy(CreationPolicy.Shared)]
	[Export(typeof(PluginDispatcher))]
	public class PluginDispatcher : BelreVo.Platform.Application.ICS.General.IcsPluginFramework.PluginDispatcher
	{
		private ICoordinator Coordinator { get; set; }

		[ImportingConstructor]
		public PluginDispatcher(ICoordinator coordinator)
		{
			// Code Contracts check; a null coordinator throws ArgumentNullException before any
			// handler is wired.
			if (coordinator == null) throw new ArgumentNullException();

			Coordinator = coordinator;
			// Handlers are wired only after Coordinator is set, since the view model handler
			// dereferences it.
			InitEventHandlers();
		}

		/// <summary>
		/// Initialize our event handlers
		/// </summary>
		private void InitEventHandlers()
		{
			HandleViewModelEvent = ViewModelEventHandler;
			HandleProcessorEvent = ProcessorEventHandler;
		}

		/// <summary>
		/// Event handler for model events
		/// </summary>
		/// <param name="source">Source of the event</param>
		/// <param name="e">Event data</param>
		public void ViewModelEventHandler(object source, ViewModelEventArgs e)
		{
			// View model events are queued onto the model's scheduler rather than raised on the
			// caller's thread, so listeners run in the model's context.
			Coordinator.ScheduleOnModel(() => RaiseViewModelEvent(source, e), System.Threading.Tasks.TaskCreationOptions.None);
		}
		/// <summary>
		/// Event handler for processor events
		/// </summary>
		/// <param name="source">Source of the event</param>
		/// <param name="e">Event data</param>
		public void ProcessorEventHandler(object source, ProcessorEventArgs e)
		{
			// Processor events are raised directly on the calling thread, unlike view model
			// events.
			RaiseProcessorEvent(source, e);
		}
	}
}
