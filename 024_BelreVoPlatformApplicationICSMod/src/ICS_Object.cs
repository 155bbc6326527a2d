using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Base class for all model objects that represent drawings. Used to decouple drawings from their specific charts.
	/// </summary>
	public abstract class ICS_Object : ModelObject
	{
		#region fields
		/// <summary>
		/// The state
		/// </summary>
		protected ICS_State _state;

		/// <summary>
		/// Whether or not we have stylized with the proper values yet
		/// </summary>
		protected bool _beenStylized;

		/// <summary>
		/// The parent
		/// </summary>
		protected readonly ObservableProperty<ICS_Object> _parent;
		#endregion fields

		#region constants

		/// <summary>
		/// Name of the Frequency property
		/// </summary>
		public const string FrequencyPropertyName = "Frequency";

		/// <summary>
		/// Name of the Parent property
		/// </summary>
		public const string ParentPropertyName = "Parent";
		#endregion constants

		#region abstract methods

		/// <summary>
		/// Requests permission from the state to Update chart objects that represent the model object. In the "Request" phase
		/// of any ICS Update, objects first find any data that they depend on that has not already been requested or
		/// received. After all data (FQL or otherwise) is requested or received, work can proceed to the "Execute" and in turn
		/// "Process" phases.
		/// </summary>
		/// <param name="updateChildren">Pass in false to prevent update of descendent objects. This approach will
		/// produce a partial update, which can be useful to performance or debuggability in certain circumstances.</param>
		/// <param name="fqlRequests">Passed around to all objects in an update cycle, allowing them to communicate
		/// what pieces of data they need. Not a parameter for ICharts or Series because this is known when Update is called.</param>
		public abstract void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests);

		/// <summary>
		/// <para>Processes update of corresponding chart objects.</para>
		/// <para>During a full ICS update, this method is called once all FQL requests have been dispatched and received.</para>
		/// </summary>
		/// <param name="updateChildren">Describes whether this object should updates its children as well.</param>
		/// <param name="fqlRequests">The current set of FQL Requests in the current cycle of drawing updates.
		/// Not the same FqlRequests that were passed to the object in the previous Request phase,
		/// as these requests either don't exist or don't match the individual objectGroups</param>
		public abstract void ProcessUpdate(bool updateChildren, DataRequestGroup fqlRequests);

		/// <summary>
		/// Requests any data required for data attributes props from the ICS Server.
		/// </summary>
		/// <param name="requests">The FQL requests to append to.</param>
		/// <param name="updateChildren">Pass in false to prevent update of descendent objects. This approach will
		/// produce a partial update, which can be useful to performance or debuggability in certain circumstances.</param>
		internal abstract void RequestAttributePropsUpdate(DataRequestGroup requests, bool updateChildren);

		/// <summary>
		/// Processes the update of data attributes properties of the drawings.
		/// </summary>
		/// <param name="requests">The FQL requests to append to.</param>
		/// <param name="updateChildren">Do the relevant drawings also update the drawing attribute properties</param>
		internal abstract void ProcessAttributePropsUpdate(DataRequestGroup requests, bool updateChildren);
		#endregion abstract methods

		#region virtual methods

		/// <summary>
		/// Begins an update on all chart objects that represent the object. To cluster FQL requests, be sure to use RequestUpdate and then
		/// ProcessUpdate in subclasses.
		/// </summary>
		/// <param name="fqlRequests">Passed around to all objects in an update cycle, allowing them to communicate
		/// what pieces of data they need.</param>
		public virtual void Update(DataRequestGroup fqlRequests)
		{
			// The default overload never forces an update.
			Update(fqlRequests, false);
		}

		/// <summary>
		/// Begins an update on all chart objects that represent a model object. To cluster FQL requests, be sure to use RequestUpdate and then
		/// ProcessUpdate in subclasses.
		/// </summary>
		/// <param name="fqlRequests">Passed around to all objects in an update cycle, allowing them to communicate
		/// what pieces of data they need.</param>
		/// <param name="forceUpdate">Forces an update to the chart.</param>
		public virtual void Update(DataRequestGroup fqlRequests, bool forceUpdate)
		{
			// A null group is replaced with an empty one, so a standalone update still runs every
			// phase.
			if (fqlRequests == null)
			{
				fqlRequests = new DataRequestGroup();
			}

			// The order is fixed: every object first lists the data it needs, then one fetch
			// serves the whole group, then processing reads the results. Processing before Execute
			// would find no data.
			RequestUpdate(true, fqlRequests);
			_state.DataFetcher.Execute(fqlRequests);
			// Children are always included here. forceUpdate is accepted but not read in this base
			// method.
			ProcessUpdate(true, fqlRequests);
		}

		/// <summary>
		/// Updates the individual frequency.
		/// </summary>
		/// <param name="newFreq">The setting to update.</param>
		public virtual void UpdateIndividualFrequency(FrequencySetting newFreq)
		{
			// No op by default
		}
		#endregion virtual methods

		#region protected fields
		/// <summary>
		/// The type represented by a string
		/// </summary>
		protected string _type = string.Empty;

		/// <summary>
		/// The Tool Tip
		/// </summary>
		protected string _tooltip = string.Empty;
		#endregion protected fields

		#region constructor
		/// <summary>
		/// Initializes a new instance of the <see cref="ICS_Object"/> class.
		/// </summary>
		/// <param name="state">The state.</param>
		protected ICS_Object(ICS_State state)
		{
			_state = state;

			// The parent is stored as an observable property named by ParentPropertyName, so
			// parent changes go through the model's change notification.
			_parent = CreateProperty<ICS_Object>(ParentPropertyName);
			// Each parent change is forwarded to ParentChanged subscribers with this object as
			// sender. _parentChanged is a field initializer, so it already exists when the handler
			// runs.
			_parent.ValueChanged += (s, e) => _parentChanged.Invoke(this, e);
		}
		#endregion constructor

		#region public properties
		/// <summary>
		/// Gets the state.
		/// </summary>
		internal ICS_State State { get { return _state; } }

		/// <summary>
		/// The type of object to create
		/// </summary>
		public string Type { get { return _type; } set { _type = value; } }

		/// <summary>
		/// Gets the what occurs when the cursor hovers over the object
		/// </summary>
		public virtual string Tooltip { get { return _tooltip; } }

		/// <summary>
		/// Gets or sets the parent.
		/// </summary>
		/// <value>The parent.</value>
		public virtual ICS_Object Parent
		{
			// The parent can be null, for example before one is assigned.
			get { return _parent.Value; }
			// Setting the parent raises ParentChanged through the forwarding handler set up in the
			// constructor.
			set { _parent.Value = value; }
		}
		#endregion public properties

		/// <summary>
		/// Occurs when [parent changed].
		/// </summary>
		public event System.EventHandler<ValueChangedEventArgs<ICS_Object>> ParentChanged
		{
			// Subscribers are kept in a WeakAwareEvent instead of a plain delegate field, and add
			// and remove pass straight through to it.
			add { _parentChanged.Add(value); }
			remove { _parentChanged.Remove(value); }
		}

		#region private fields
		/// <summary>
		/// The parent changed
		/// </summary>
		private readonly WeakAwareEvent<ValueChangedEventArgs<ICS_Object>> _parentChanged = new WeakAwareEvent<ValueChangedEventArgs<ICS_Object>>();
		#endregion private fields
	}
}
