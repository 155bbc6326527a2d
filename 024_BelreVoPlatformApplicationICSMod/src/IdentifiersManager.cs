using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;

using BelreVo.Interop.MidaTia;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Services;



namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// An object that manages operations around the set of selected ticker symbols in a Chart
    /// </summary>
    internal class IdentifiersManager : ModelObject
    {
        /// <summary>
        /// Raised when the <see cref="State"/> changes
        /// </summary>
        public EventHandler<IdentifiersStateChangedEventArgs> IdentifiersStateChanged;

        /// <summary>
        /// Raised when the <see cref="State"/> <em>may</em> have changed, but before the State has
        /// been updated
        /// </summary>
        public EventHandler<IdentifiersStateChangedEventArgs> PreviewIdentifiersStateChanged;


        /// <summary>
        /// Name of <see cref="State"/>
        /// </summary>
        public static readonly string StatePropertyName = nameof(State);

        /// <summary>
        /// Name of <see cref="ActiveIdentifiers"/>
        /// </summary>
        public static readonly string ActiveIdentifiersPropertyName = nameof(ActiveIdentifiers);

        /// <summary>
        /// Name of <see cref="ActiveIdentifier"/>
        /// </summary>
        public static readonly string ActiveIdentifierPropertyName = nameof(ActiveIdentifier);


        private readonly ObservableProperty<IdentifiersState> _state;
        private readonly ObservableCollectionProperty<string> _activeIdentifiers;
        private readonly ObservableProperty<string> _activeIdentifier;

        private IMidaTia _selectionInterface;


        /// <summary>
        /// Gets or sets the <see cref="IdentifiersState"/>
        /// </summary>
        public IdentifiersState State
        {
            get { return _state.Value; }
            private set { _state.Value = value; }
        }


        /// <summary>
        /// Gets the set of identifiers
        /// </summary>
        public IEnumerable<string> Identifiers => State.Identifiers;

        /// <summary>
        /// Gets or sets the active set of identifiers
        /// </summary>
        public IEnumerable<string> ActiveIdentifiers
        {
            get { return _activeIdentifiers.Value; }
            set { _activeIdentifiers.Reset(value); }
        }

        /// <summary>
        /// Gets or sets the active <em>single</em> identifier
        /// </summary>
        public string ActiveIdentifier
        {
            get { return _activeIdentifier.Value; }
            set { _activeIdentifier.Value = value; }
        }

        /// <summary>
        /// Update the home exchange used to determine if a localized ticker should be used
        /// </summary>
        /// <param name="homeExchange">Home exchange used to determine if a localized ticker should be used</param>
        public void UpdateHomeExchange( string homeExchange )
        {
            var selection = SelectionInterface as SelectionAPIWrapper;

            if ( selection == null )
            {
                throw new InvalidOperationException( $"Only Type {nameof( SelectionAPIWrapper )} support updating the home exchange" );
            }

            selection.UpdateLocalExchange( homeExchange );
        }


        /// <summary>
        /// Gets or sets the interface to put the identifiers on
        /// </summary>
        public IMidaTia SelectionInterface
        {
            get { return _selectionInterface; }
            set
            {
                if ( value == null ) { throw new ArgumentNullException( "value" ); }

                object allValues = null;
                object currentSelection = null;

                bool hasExistingInterface = _selectionInterface != null;
                if ( hasExistingInterface )
                {
                    _selectionInterface.GetAllValues( out allValues );
                    _selectionInterface.GetCurrentSelectionIndices( out currentSelection );
                }

                _selectionInterface = value;

                if ( hasExistingInterface )
                {
                    _selectionInterface.SetValues( allValues );
                    _selectionInterface.SetSelections( currentSelection );
                }
            }
        }


        /// <summary>
        /// Initializes a new <see cref="IdentifiersManager"/>
        /// </summary>
        /// <param name="selectionInterface">The interface that interact with identifiers</param>
        public IdentifiersManager( IMidaTia selectionInterface )
            : this( Enumerable.Empty<string>(), selectionInterface )
        {}

        /// <summary>
        /// Initializes a new <see cref="IdentifiersManager"/>
        /// </summary>
        /// <param name="ids">Identifiers to include on the <see cref="SelectionInterface"/></param>
        /// <param name="selectionInterface">The interface that interact with identifiers</param>
        public IdentifiersManager( IEnumerable<string> ids, IMidaTia selectionInterface )
            : this( new IdentifiersState( ids, ids ), selectionInterface )
        {}

        /// <summary>
        /// Initializes a new <see cref="IdentifiersManager"/>
        /// </summary>
        /// <param name="state">State to initialize via</param>
        /// <param name="selectionInterface">The interface that interact with identifiers</param>
        public IdentifiersManager( IdentifiersState state, IMidaTia selectionInterface )
        {
            SelectionInterface = selectionInterface;

            _state = CreateProperty( StatePropertyName, IdentifiersState.Empty );
            _state.ValueChanged += ( x, y ) => ActiveIdentifiers = y.NewValue.ActiveIdentifiers;

            _activeIdentifiers = CreateCollection( ActiveIdentifiersPropertyName, State.ActiveIdentifiers );
            _activeIdentifier = CreateProperty( ActiveIdentifierPropertyName, ActiveIdentifiers.FirstOrDefault() ?? string.Empty );
            _activeIdentifiers.CollectionChanged += ( x, y ) =>
            ActiveIdentifier =
            ( y.Action == NotifyCollectionChangedAction.Reset
              ? ActiveIdentifiers.FirstOrDefault()
              : y.NewItems.OfType<string>().FirstOrDefault() )
            ?? string.Empty;

            SetState( state );
        }
        #region Identifier Operations

        /// <summary>
        /// Gets the set of all supported delimiters
        /// </summary>
        private static readonly char[] MultiTickerDelimiters = { ' ', ',' };


        /// <summary>
        /// Set this Chart's <see cref="Identifiers"/> to the parameter value
        /// </summary>
        /// <param name="ids"><see cref="Identifiers"/></param>
        public void SetIdentifiers( IEnumerable<string> ids )
        {
            SetIdentifiersImpl( ids );
            ProcessStateChange();
        }

        /// <summary>
        /// A helper method meant to sanitize ticker inputs by splitting them on the ticker delimiters
        /// </summary>
        /// <param name="idsToSanitize">A list of identifiers that could potentially needed to be split based on the ticker split deliminators;
        /// replaced by the split list</param>
#if CODECONTRACTS
        [ContractVerification( false )]
#endif
        public static void SanitizeIdentifiers( ref IEnumerable<string> idsToSanitize )
        {
            // Split strings based on delimiters
            idsToSanitize = idsToSanitize.SelectMany( s => s.Split( MultiTickerDelimiters, StringSplitOptions.RemoveEmptyEntries ).AsEnumerable() );
        }

        private void SetIdentifiersImpl( IEnumerable<string> ids )
        {
            if ( ids == null ) { throw new ArgumentNullException( "ids" ); }

            SanitizeIdentifiers( ref ids );

            SelectionInterface.SetValues( ids.ToArray() );
        }


        /// <summary>
        /// Gets the identifiers from the selection interface
        /// </summary>
        /// <returns>All of the identifiers from the selection interface</returns>
        private IEnumerable<string> GetIdentifiersFromSelectionInterface()
        {
            object temp;
            SelectionInterface.GetAllValues( out temp );
            return (string[])temp;
        }

        /// <summary>
        /// Gets the active identifiers from the selection interface
        /// </summary>
        /// <returns>All of the active identifiers from the selection interface</returns>
        private IEnumerable<string> GetActiveIdentifiersFromSelectionInterface()
        {
            object temp;
            SelectionInterface.GetCurrentValues( out temp );
            return (string[])temp;
        }


        /// <summary>
        /// Set the set of <see cref="ActiveIdentifiers"/> to the parameter
        /// <para>Note that any active identifiers that aren't included in the given collection will be added to the
        /// universe</para>
        /// </summary>
        /// <param name="activeIds">New <see cref="ActiveIdentifiers"/></param>
        public void SetActiveIdentifiers( IEnumerable<string> activeIds )
        {
            SetActiveIdentifiersImpl( activeIds );
            ProcessStateChange();
        }

        /// <summary>
        /// Set the set of <see cref="ActiveIdentifiers"/> to the parameter
        /// <para>Note that any active identifiers that aren't included in the given collection will be added to the
        /// universe</para>
        /// </summary>
        /// <param name="activeIds">New <see cref="ActiveIdentifiers"/></param>
        private void SetActiveIdentifiersImpl( IEnumerable<string> activeIds )
        {
            if ( activeIds == null ) { throw new ArgumentNullException( "activeIds" ); }

            SanitizeIdentifiers( ref activeIds );

            var identifiers = GetIdentifiersFromSelectionInterface();
            var inactiveIds = activeIds.Except( identifiers );

            AddIdentifiersImpl( inactiveIds );

            SelectionInterface.SetSelections( activeIds.ToArray() );
        }


        /// <summary>
        /// Raises the <see cref="IdentifiersStateChanged"/>
        /// </summary>
        /// <param name="e">Event data</param>
        private void RaiseIdentifiersStateChanged( IdentifiersStateChangedEventArgs e )
        {
            IdentifiersStateChanged?.Invoke( this, e );
        }

        /// <summary>
        /// Raises the <see cref="PreviewIdentifiersStateChanged"/>
        /// </summary>
        /// <param name="e">Event data</param>
        private void RaisePreviewIdentifiersStateChanged( IdentifiersStateChangedEventArgs e )
        {
            PreviewIdentifiersStateChanged?.Invoke( this, e );
        }


        /// <summary>
        /// Add <paramref name="ids"/> to the universe, maintaining the current selection
        /// </summary>
        /// <param name="ids">New <see cref="Identifiers"/></param>
        private void AddIdentifiersImpl( IEnumerable<string> ids )
        {
            if ( !ids.Any() ) { return; }

            SelectionInterface.AddValues( ids.ToArray() );
        }

        /// <summary>
        /// Add the given identifiers to the universe, maintaining the current selection
        /// </summary>
        /// <param name="ids">New <see cref="Identifiers"/></param>
        public void AddIdentifiers( IEnumerable<string> ids )
        {
            AddIdentifiersImpl( ids );
            ProcessStateChange();
        }


        /// <summary>
        /// Remove the given identifiers from the universe
        /// <para>Note that if an active identifier is removed, then it will no longer be an active identifier</para>
        /// </summary>
        /// <param name="ids">Identifiers to be removed from the interface</param>
        public void RemoveIdentifiers( IEnumerable<string> ids )
        {
            if ( !ids.Any() ) { return; }

            SelectionInterface.RemoveValues( ids.ToArray() );
            ProcessStateChange();
        }

        /// <summary>
        /// Broadcasts the changes to <see cref="IdentifiersStateChanged"/> if <see cref="State"/> was changed by the current
        /// method
        /// </summary>
        private void ProcessStateChange()
        {
            var newState = new IdentifiersState( GetIdentifiersFromSelectionInterface(), GetActiveIdentifiersFromSelectionInterface() );
            var idsChanged = GenerateEventArgsIfIdentifiersChanged( newState );
            var activeIdsChanged = GenerateEventArgsIfActiveIdentifiersChanged( newState );

            // Don't raise the event there's nothing to report
            if ( idsChanged == null && activeIdsChanged == null ) { return; }

            var e = new IdentifiersStateChangedEventArgs( idsChanged, activeIdsChanged );
            RaisePreviewIdentifiersStateChanged( e );
            State = newState;
            RaiseIdentifiersStateChanged( e );
        }

        private IdentifiersChangedEventArgs GenerateEventArgsIfIdentifiersChanged( IdentifiersState idsStateAfterChange )
        {
            var before = Identifiers;
            var after = idsStateAfterChange.Identifiers;

            if ( before.SequenceEqual( after ) ) { return null; }

            var added = after.Except( before );
            var removed = before.Except( after );

            return new IdentifiersChangedEventArgs( added, removed );
        }

        private ActiveIdentifiersChangedEventArgs GenerateEventArgsIfActiveIdentifiersChanged( IdentifiersState idsStateAfterChange )
        {
            var before = ActiveIdentifiers;
            var after = idsStateAfterChange.ActiveIdentifiers;

            if ( before.SequenceEqual( after ) ) { return null; }

            return new ActiveIdentifiersChangedEventArgs( before, after );
        }


        /// <summary>
        /// Sets <see cref="State"/> to match the given <paramref name="state"/>
        /// </summary>
        /// <param name="state">The state to set on the receiver</param>
        public void SetState( IdentifiersState state )
        {
            if ( state == null ) { throw new ArgumentNullException( nameof( state ) ); }

            SetIdentifiersImpl( state.Identifiers );

            if ( state.ActiveIdentifiers != null )
            {
                SetActiveIdentifiersImpl( state.ActiveIdentifiers );
            }

            ProcessStateChange();
        }
        #endregion
    }
}
