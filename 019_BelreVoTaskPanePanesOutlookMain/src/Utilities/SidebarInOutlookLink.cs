/*
 * Connects the currently selected Outlook item to whichever sidebar client and client state the
 * context provider reports as active. Selection, parsing, trigger and item events become numbered
 * outbound events. Each client|state pair has its own connection state, which queues events until
 * the client first sets its hooked events. After that, events go straight to OutlookEventHandler.
 * Events the client must acknowledge are held until RespondToEvent. A Process response then runs
 * the delete, save/send, send or close on the dispatcher and reports failures through
 * OutlookEventErrorHandler.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Threading;
using static BelreVo.TaskPane.Panes.OutlookMain.Utilities.ContextManager;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Outlook;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
  /// <summary>
  /// Implements ISidebarInOutlookLink; the active client reaches this instance through
  /// ConnectSioLink.
  /// </summary>
  internal class SidebarInOutlookLink : ISidebarInOutlookLink
  {
    private readonly ISioContextProvider _contextProvider;
    
    /// <summary>
    /// The client currently linked; swapped only in ContextProvider_ActiveSioClientChanged, which
    /// also moves the event subscriptions and the link connection.
    /// </summary>
    private ISioClient _client;

    /// <summary>
    /// Shared by every client and event kind; each outbound event takes the current value and
    /// post-increments it, so it is also the key into EventPendingAcknowledgement.
    /// </summary>
    private int _sequenceNo;
    /// <summary>
    /// Owned by this class: replaced and disposed on selection change, and set to null after
    /// actions that delete or close the item.
    /// </summary>
    private OutlookObj _selectedObj;
    /// <summary>
    /// Keyed by CurrentClientStateName; entries are added but never removed, so returning to an
    /// earlier client|state reuses its hooks, queue and pending acknowledgements.
    /// </summary>
    private readonly IDictionary<string, ClientConnectionState> _clientConnectionStates;

    
    /// <summary>
    /// Builds the dictionary key from client name and active state name, e.g. "A" and "B" give
    /// "A|B"; null when there is no client or either part is null or empty.
    /// </summary>
    private string CurrentClientStateName
    {
      get
      {
        if (_client == null) return null;

        var clientName = _client.SioClientName;
        var stateName  = _client.ActiveStateName;

        if (string.IsNullOrEmpty(clientName) || string.IsNullOrEmpty(stateName)) return null;

        var sb = new StringBuilder();
        sb.Append(clientName);
        sb.Append('|');
        sb.Append(stateName);

        return sb.ToString();
      }
    }

    /// <summary>
    /// Null both when no key can be built and when SyncClientConnectionState has not yet created an
    /// entry for the key.
    /// </summary>
    private ClientConnectionState CurrentClientConnectionState
    {
      get
      {
        var clientStateName = CurrentClientStateName;
        if(string.IsNullOrEmpty(clientStateName)) return null;

        ClientConnectionState state;
        _clientConnectionStates.TryGetValue(clientStateName, out state);

        if (state == null) return null;

        return state;
      }
    }

    public SidebarInOutlookLink(ISioContextProvider contextProvider)
    {
      _clientConnectionStates = new Dictionary<string, ClientConnectionState>();
      _contextProvider = contextProvider;
      _contextProvider.ActiveSioClientChanged += ContextProvider_ActiveSioClientChanged;
    }

    public ISioContext SioContext
    {
      get { return _contextProvider.SioContext; }
    }

    /// <summary>
    /// Both raisers call subscribers synchronously on the calling thread.
    /// </summary>
    private void OnOutlookEvent(SidebarInOutlookEventArgs args)
    {
      if (OutlookEventHandler != null) OutlookEventHandler(this, args);
    }

    private void OnOutlookErrorEvent(SidebarInOutlookErrorEventArgs args)
    {
      if (OutlookEventErrorHandler != null) OutlookEventErrorHandler(this, args);
    }

    /// <summary>
    /// Routes every outbound event: dropped without a state, queued while the state still queues,
    /// otherwise recorded for acknowledgement when required and raised. Only queued events are
    /// later filtered by HookedEvents; events raised here directly are not.
    /// </summary>
    private void FireOutboundEvent(SidebarInOutlookEvent sidebarInOutlookEvent)
    {
      var clientConnectionState = CurrentClientConnectionState;
      if(clientConnectionState == null) return;

      if (clientConnectionState.EventsMustBeQueued)
      {
        clientConnectionState.PendingEventQueue.Enqueue(sidebarInOutlookEvent);

        return;
      }

      if (sidebarInOutlookEvent.Acknowledge)
      {
        // Dictionary.Add throws on a duplicate key, which cannot arise while sequence numbers stay
        // unique.
        clientConnectionState.EventPendingAcknowledgement.Add(sidebarInOutlookEvent.SeqNo, sidebarInOutlookEvent);
      }

      OnOutlookEvent(new SidebarInOutlookEventArgs(sidebarInOutlookEvent));
    }

    /// <summary>
    /// Reads and writes the hooks of the current client|state only; with no state the getter
    /// reports None and the setter does nothing.
    /// </summary>
    public SidebarInOutlookEventType HookedEvents
    {
      get
      {
        var clientConnectionState = CurrentClientConnectionState;

        return clientConnectionState != null ? clientConnectionState.HookedEvents : SidebarInOutlookEventType.None;
      }
      set
      {
        var clientConnectionState = CurrentClientConnectionState;
        if(clientConnectionState == null) return;

        // A new state starts with None, so assigning None to it changes nothing and leaves its
        // events queued.
        if (value == clientConnectionState.HookedEvents) return;
        clientConnectionState.HookedEvents = value;

        if (clientConnectionState.EventsMustBeQueued)
        {
          // Releases the queue once, on the first change; ProcessPendingQueue clears
          // EventsMustBeQueued before replaying, so FireOutboundEvent raises the replayed events
          // instead of queueing them again.
          clientConnectionState.ProcessPendingQueue(FireOutboundEvent);
        }

        // Translates the new hooks onto the selected appointment so Outlook reports the matching
        // item events.
        if (_selectedObj == null || !(SelectedItemSupportsHookEvents)) return;

        SyncSelectedItemEventHooks();
      }
    }

    /// <summary>
    /// Stores a qualification on a still-pending event, which RespondToEvent reads later, e.g.
    /// CloseOnCompletion for ItemWrite; unknown sequence numbers are ignored.
    /// </summary>
    public void QualifyEvent( int seqNo, SidebarInOutlookEventQualification qualification )
    {
      var clientConnectionState = CurrentClientConnectionState;
      if(clientConnectionState == null) return;

      var queue = clientConnectionState.EventPendingAcknowledgement;
      if ( !queue.ContainsKey( seqNo ) ) return;

      var sidebarInOutlookEvent = queue[ seqNo ];

      sidebarInOutlookEvent.Qualification = qualification;
    }

    /// <summary>
    /// An Acknowledge response only confirms receipt and keeps the event pending, so it can still
    /// be qualified and answered later. Any other response removes it. Only Process on an event
    /// that needed acknowledgement goes on to act on Outlook.
    /// </summary>
    public void RespondToEvent( int seqNo, SidebarInOutlookEventResponse response )
    {
      var clientConnectionState = CurrentClientConnectionState;
      if(clientConnectionState == null) return;

      var queue = clientConnectionState.EventPendingAcknowledgement;
      if ( !queue.ContainsKey( seqNo ) ) return;

      var sidebarInOutlookEvent = queue[ seqNo ];

      switch ( response )
      {
        case SidebarInOutlookEventResponse.Acknowledge:
          return;
        default:
          queue.Remove( seqNo );
          break;
      }

      if ( !sidebarInOutlookEvent.Acknowledge ) return;
      if ( response != SidebarInOutlookEventResponse.Process ) return;

      // An event tied to an item is carried out only while that same item is still selected; a
      // later selection change makes the response a no-op.
      if (sidebarInOutlookEvent.SubjectObjKey != null)
      {
        if ( _selectedObj == null ) return;
        if ( !sidebarInOutlookEvent.SubjectObjKey.Equals( _selectedObj.Key ) ) return;
      }

      switch ( sidebarInOutlookEvent.EventType )
      {
        case SidebarInOutlookEventType.ItemDelete:
          var itemObjKey = new OutlookObjKey(_selectedObj.Key);
          var deleteAppointment = _selectedObj as OutlookAppointment;
          if (deleteAppointment == null) break;

          // All item actions run later on the dispatcher at ContextIdle, so the caller returns
          // before Outlook does the work; the lambda captures the appointment, not the field.
          SidebarUtilities.InvokeOnDispatcher(() =>
          {
            using (var eventSink = new OutlookAppointment.EventSink(deleteAppointment))
            {
              eventSink.Enable(
                OutlookAppointment.EventSinkSettings.ReportEvents |
                OutlookAppointment.EventSinkSettings.DisableItemNotHandledAlert);

              // Meetings the user organised are deleted once they have ended, and cancelled
              // towards attendees while the end time is still ahead, e.g. a meeting ending
              // tomorrow is cancelled. Received meetings and plain appointments are simply
              // deleted.
              if (deleteAppointment.IsMeeting && !deleteAppointment.WasReceivedFromSomeoneElse)
              {
                if (deleteAppointment.EndTimeUTC < DateTime.UtcNow)
                {
                  deleteAppointment.Delete();
                }
                else
                {
                  deleteAppointment.Cancel();
                }
              }
              else
              {
                deleteAppointment.Delete();
              }
              
              deleteAppointment.Dispose();

              _selectedObj = null;
            }
          }, DispatcherPriority.ContextIdle);

          break;
        case SidebarInOutlookEventType.ItemWrite:
          var appointment = _selectedObj as OutlookAppointment;
          // Read here from the qualification set through QualifyEvent before this response.
          var closeOnCompletion = sidebarInOutlookEvent.Qualification.HasFlag(SidebarInOutlookEventQualification.CloseOnCompletion);
          if (appointment == null) break;

          SidebarUtilities.InvokeOnDispatcher(() =>
          {
            string errorMessage = null;
            try
            {
              bool sentInsteadOfSaved = false;

              using (var eventSink = new OutlookAppointment.EventSink(appointment))
              {
                eventSink.Enable(
                  OutlookAppointment.EventSinkSettings.ReportEvents |
                  OutlookAppointment.EventSinkSettings.DisableItemNotHandledAlert);

                // Only organiser meetings already sent to attendees need the send-or-save
                // decision; everything else is saved.
                if (appointment.IsMeeting && !appointment.WasReceivedFromSomeoneElse
                  && appointment.WasSentToAttendees)
                {
                  // Compares the item's state from its inspector snapshot with its current state.
                  // If either snapshot cannot be taken, filterRequiresSend stays true and the
                  // update is sent.
                  var originalAppointment = Globals.OutlookApplication.AppointmentSnapshot(appointment.InspectorHandle);
                  var currentAppointment = new OutlookAppointmentSnapshot();

                  var filterRequiresSend = true;

                  if (originalAppointment != null && currentAppointment.TakeSnapshot(appointment))
                  {
                    var changes = currentAppointment.GetChangedValues(originalAppointment);
                    
                    // We check the changes against well-known filter requires send.
                    filterRequiresSend = (changes & OutlookAppointmentSnapshot.ChangeRequiresSendFilter) != 0;
                  }

                  if (filterRequiresSend)
                  {
                    appointment.Send();
                    sentInsteadOfSaved = true;
                  }
                  else
                  {
                    appointment.Save();
                  }
                }
                else
                {
                  appointment.Save();
                }
              }
              

              // A meeting that was sent is not closed here even when CloseOnCompletion was
              // requested.
              if (closeOnCompletion && !sentInsteadOfSaved)
              {
                // When the client has hooked Close, a Close event is reported for the item instead
                // of closing the window directly.
                if (appointment.HookedEvents.HasFlag(OutlookAppointmentEventType.Close))
                {
                  appointment.ReportEvent(OutlookAppointmentEventType.Close, true);
                }
                else
                {
                  using (var closeEventSink = new OutlookAppointment.EventSink(appointment))
                  {
                    closeEventSink.Enable(OutlookAppointment.EventSinkSettings.ReportEvents);

                    appointment.Close();
                  }

                  // Cleared only on the direct close path; on the reported path the selection
                  // stays.
                  _selectedObj = null;
                }
              }
            }
            catch (COMException ex)
            {
              var exMessage = ex.Message;
              
              // COM errors whose message contains "E_ABORT" are only logged; all other errors are
              // logged and passed to OutlookEventErrorHandler.
              if(!exMessage.Contains( "E_ABORT" ))
              {              
                TPLogger.Info( "Reported Exception: " + ex );

                errorMessage = exMessage;
              }
              else
              {
                TPLogger.Info( "Unreported Exception: " + ex );                
              }
            }
            catch ( Exception ex )
            {
              errorMessage = ex.Message;
              
              TPLogger.Error( ex );
            }

            // Nothing is raised when the action succeeded or the error was only logged.
            if (String.IsNullOrEmpty(errorMessage)) return;
            OnOutlookErrorEvent(new SidebarInOutlookErrorEventArgs(errorMessage));
          }, DispatcherPriority.ContextIdle);

          break;
        case SidebarInOutlookEventType.Send:
          var sendObjKey = new OutlookObjKey(_selectedObj.Key);
          // The item is sent only when the selection is an OutlookAppointment; other objects are
          // left alone.
          var mailItem = _selectedObj as OutlookAppointment;
          if (mailItem == null) break;

          SidebarUtilities.InvokeOnDispatcher(() =>
          {
            string errorMessage = null;
            try
            {
              using (var eventSink = new OutlookAppointment.EventSink(mailItem))
              {
                // Same pattern as ItemWrite, with the Send setting added to the sink; errors are
                // sorted by the same E_ABORT rule.
                eventSink.Enable(
                  OutlookAppointment.EventSinkSettings.ReportEvents |
                  OutlookAppointment.EventSinkSettings.Send |
                  OutlookAppointment.EventSinkSettings.DisableItemNotHandledAlert);

                mailItem.Send();
              }
            }
            catch (COMException ex)
            {
              var exMessage = ex.Message;
              
              if(!exMessage.Contains( "E_ABORT" ))
              { 
                TPLogger.Info( "Reported Exception: " + ex );

                errorMessage = exMessage;
              }
              else
              {
                TPLogger.Info( "Unreported Exception: " + ex );                
              }
            }
            catch ( Exception ex )
            {
              errorMessage = ex.Message;
              
              TPLogger.Error( ex );
            }

            if (String.IsNullOrEmpty(errorMessage)) return;
            OnOutlookErrorEvent(new SidebarInOutlookErrorEventArgs(errorMessage));
          }, DispatcherPriority.ContextIdle);

          break;
        case SidebarInOutlookEventType.ItemClose:
          {
            // The key is captured before closing, because _selectedObj is cleared inside the
            // deferred lambda.
            var objKey = new OutlookObjKey(_selectedObj.Key);
            var closeAppointment = _selectedObj as OutlookAppointment;
            if (closeAppointment != null)
            {
              SidebarUtilities.InvokeOnDispatcher(() =>
              {
                using (var eventSink = new OutlookAppointment.EventSink(closeAppointment))
                {
                  eventSink.Enable(OutlookAppointment.EventSinkSettings.ReportEvents);

                  closeAppointment.Close();
                }

                _selectedObj = null;
                // Closing through this path reports the action finish for the item's
                // show-and-action snapshot, if one is stored.
                FireOnActionFinishEvent(objKey, OutlookAppointmentEventType.Close);
              }, DispatcherPriority.ContextIdle);
            }
          }
          break;
      }
    }

    /// <summary>
    /// Runs when the client or its state name changes: ensures a state entry exists for the new
    /// key, then reapplies that state's hooks to the selection, or None if no key could be built.
    /// </summary>
    private void SyncClientConnectionState()
    {
      var clientStateName = CurrentClientStateName;
      if (clientStateName != null)
      {
        if (!_clientConnectionStates.ContainsKey(clientStateName))
        {
          _clientConnectionStates[clientStateName] = new ClientConnectionState();
        }
      }

      if (_selectedObj == null || !(SelectedItemSupportsHookEvents)) return;

      SyncSelectedItemEventHooks();
    }

    /// <summary>
    /// Fires the action-finish notification for actions the appointment itself reports as ended.
    /// </summary>
    private void SelectedItem_OnEndOfAction(object sender, OutlookAppointmentOnEndOfActionEventArgs args)
    {
      if (args.Obj == null) return;
      FireOnActionFinishEvent(args.Obj.Key, args.EventType);
    }
    /// <summary>
    /// Recovers ActionSeqNo from the JSON start parameter stored in the snapshot, using -1 when
    /// that parameter is absent. It then posts a serialized finish parameter on the CoI director at
    /// Normal priority.
    /// </summary>
    private void FireOnActionFinishCoiEvent(SidebarOutlookContextSnapshot snapshot, OutlookAppointmentEventType eventType)
    {
      if (snapshot!= null)
      {
        SidebarUtilities.InvokeOnDispatcher(() =>
        {
          var coiEvent = new Interop.CoiEvent.CoiEventImplClass() as Interop.CoiDirector.ICoiEvent;
          if (coiEvent != null)
          {
            Chronos.Services.Monitoring.AppointmentOnActionStartParam actionStartParam = null;
            if (!string.IsNullOrEmpty(snapshot.ActionParameters.Get(SidebarOutlookContextSnapshot.jsonParam)))
              actionStartParam = Chronos.Services.Monitoring.AppointmentOnActionEventParam.DeSerialize<Chronos.Services.Monitoring.AppointmentOnActionStartParam>(snapshot.ActionParameters[SidebarOutlookContextSnapshot.jsonParam]);

            var paramFinish = new Chronos.Services.Monitoring.AppointmentOnActionFinishParam()
            {
              OutlookObjKey = snapshot.ObjKey,
              EventType = eventType,
              ActionSeqNo = (actionStartParam != null) ? actionStartParam.ActionSeqNo : -1,
              WindowRef = snapshot.WindowRef
            };
            var onActionFinish = Chronos.Services.Monitoring.AppointmentOnActionEventParam.Serialize(paramFinish);

            coiEvent.ActionID = "Chronos.ShowAndActionFinish";
            coiEvent.SetProperty("ShowAndActionParam", onActionFinish);

            Globals.CoiDirector.PostCoiEvent(coiEvent);
          }
        }, DispatcherPriority.Normal);
      }
    }
    /// <summary>
    /// Acts at most once per stored snapshot: it is fetched, handed to the posting method and
    /// removed, so a later finish for the same key only logs.
    /// </summary>
    private void FireOnActionFinishEvent(OutlookObjKey objKey, OutlookAppointmentEventType eventType)
    {
      var app = Globals.OutlookApplication;

      if (app.HasContextSnapshotShowAndAction(objKey))
      {
        TPLogger.Debug(string.Format("FireOnActionFinish: Event: {0} - Process", eventType));
        FireOnActionFinishCoiEvent(app.FetchContextSnapshotShowAndAction(objKey), eventType);
        app.RemoveContextSnapshotShowAndAction(objKey);
      }
      else
      {
        TPLogger.Debug(string.Format("FireOnActionFinish: Event: {0} - No context snapshot found", eventType));
      }
    }
    /// <summary>
    /// Callers check _selectedObj for null first; the property below dereferences it. The direct
    /// cast throws if a hookable item is not an OutlookAppointment.
    /// </summary>
    private void AttachSelectedItemEventHandler()
    {
      if (!SelectedItemSupportsHookEvents)
      {
        return;
      }

      var appointment = (OutlookAppointment) _selectedObj;
      appointment.ChangeHandler += SelectedItem_AppointmentChanged;
      appointment.HasSidebarAttached = true;
      appointment.SetOnEndOfActionEventHandler(SelectedItem_OnEndOfAction);
    }

    public event EventHandler<SidebarInOutlookEventArgs> OutlookEventHandler;
    public event EventHandler<SidebarInOutlookErrorEventArgs> OutlookEventErrorHandler;

    /// <summary>
    /// Unhooks all Outlook events and the change handler before the object is disposed, so the old
    /// item reports nothing more here.
    /// </summary>
    private void DetachSelectedItemEventHandler()
    {
      if (!SelectedItemSupportsHookEvents) return;

      var appointment = (OutlookAppointment) _selectedObj;

      appointment.HookEvents(OutlookAppointmentEventType.None);
      appointment.ChangeHandler -= SelectedItem_AppointmentChanged;
      appointment.HasSidebarAttached = false;
    }

    private void DisposeSelectedObject()
    {
      if (_selectedObj == null) return;

      DetachSelectedItemEventHandler();

      _selectedObj.Dispose();

      _selectedObj = null;
    }

    /// <summary>
    /// Items of type None or Unclassified are never hooked; every other type is treated as an
    /// appointment by the casts.
    /// </summary>
    protected bool SelectedItemSupportsHookEvents
    {
      get { return _selectedObj.Type != OutlookObjType.None && 
                   _selectedObj.Type != OutlookObjType.Unclassified; }
    }

    /// <summary>
    /// Maps sidebar event flags to appointment event flags, e.g. ItemWrite|Send becomes Write|Send.
    /// Flags with no item counterpart, such as SelectionChange, are not passed on.
    /// </summary>
    private void SyncSelectedItemEventHooks()
    {
      if (!(SelectedItemSupportsHookEvents)) return;


      var hookedEvents = SidebarInOutlookEventType.None;
      var clientConnectionState = CurrentClientConnectionState;
      if (clientConnectionState != null)
      {
        hookedEvents = clientConnectionState.HookedEvents;
      }

      var externalWindow = (OutlookAppointment) _selectedObj;

      var eventsToHook = OutlookAppointmentEventType.None;
      if ((hookedEvents & SidebarInOutlookEventType.ItemDelete) != 0)
        eventsToHook |= OutlookAppointmentEventType.Delete;
      if ((hookedEvents & SidebarInOutlookEventType.ItemWrite) != 0)
        eventsToHook |= OutlookAppointmentEventType.Write;
      if ((hookedEvents & SidebarInOutlookEventType.Send) != 0)
        eventsToHook |= OutlookAppointmentEventType.Send;
      if ((hookedEvents & SidebarInOutlookEventType.ItemClose) != 0)
        eventsToHook |= OutlookAppointmentEventType.Close;

			externalWindow.HookEvents(eventsToHook);
		}

    /// <summary>
    /// Turns Processing into ParsingInitialised and Complete into ParsingCompleted; other parsing
    /// states, or no selection, send nothing.
    /// </summary>
    public void ParsingStageChanged(
      object                      sender, 
      ParsingStateChangeEventArgs args)
    {
      if (_selectedObj == null) return;

      var sieEventType = SidebarInOutlookEventType.None;

      if ( args.NewParsingState == ParsingState.Processing)
      {
        sieEventType = SidebarInOutlookEventType.ParsingInitialised;
      }

      if ( args.NewParsingState == ParsingState.Complete)
      {
        sieEventType = SidebarInOutlookEventType.ParsingCompleted;
      }

      if(sieEventType == SidebarInOutlookEventType.None)
      {
        return;
      }

      var sieEvent = new SidebarInOutlookEvent
                     {
                       SubjectObjKey = new OutlookObjKey( _selectedObj.Key ),
                       EventType    = sieEventType,
                       SeqNo        = _sequenceNo++,
                       Acknowledge  = false,
                     };
      
      FireOutboundEvent(sieEvent);
    }

    /// <summary>
    /// Forwards a process-document request as an unacknowledged event about the selected item.
    /// </summary>
    public void ProcessDocumentRequestReceived(object sender, EventArgs args)
    {
      if (_selectedObj == null)
      {
        return;
      }

      var sieEvent = new SidebarInOutlookEvent
      {
        SubjectObjKey = new OutlookObjKey(_selectedObj.Key),
        EventType = SidebarInOutlookEventType.ProcessDocumentRequestReceived,
        SeqNo = _sequenceNo++,
        Acknowledge = false,
      };
      
      FireOutboundEvent(sieEvent);
    }
    
    /// <summary>
    /// Acts only when the selected key really changes. The old item is disposed first. When the new
    /// key is null or no application is available, no SelectionChange is sent. If fetching returns
    /// null, the event is still sent with the new key.
    /// </summary>
    public void SelectionChanged( object sender, EventArgs args )
    {
      var newItemKey = _contextProvider.SioContext.CurrentSelectedItemKey;

      var objKey = _selectedObj == null ? null : _selectedObj.Key;
      if ( ( objKey == null && newItemKey == null ) ||
           ( objKey != null && newItemKey != null && objKey.CompareTo( newItemKey ) == 0 ) ) return;

      if ( _selectedObj != null )
      { 
        DisposeSelectedObject();
      }

      if ( newItemKey == null ) return;

      var objMgr = Globals.OutlookApplication;
      if ( objMgr == null ) return;
      _selectedObj = objMgr.FetchObject(newItemKey);

      if ( _selectedObj != null && SelectedItemSupportsHookEvents )
      {
        AttachSelectedItemEventHandler();
        SyncSelectedItemEventHooks();
      }

      var sieEvent = new SidebarInOutlookEvent
      {
        SubjectObjKey = new OutlookObjKey( newItemKey ),
        EventType    = SidebarInOutlookEventType.SelectionChange,
        SeqNo        = _sequenceNo++,
        Acknowledge  = false,
      };

      FireOutboundEvent(sieEvent);
    }

    /// <summary>
    /// Only Delete, Write, Send and Close are forwarded, and only while someone listens. Each needs
    /// acknowledgement exactly when Outlook says it can still be cancelled.
    /// </summary>
    private void SelectedItem_AppointmentChanged( object sender, OutlookAppointmentEventArgs args )
    {
      if ( OutlookEventHandler == null ) return;

      switch ( args.EventType )
      {
        case OutlookAppointmentEventType.Delete:
        case OutlookAppointmentEventType.Write:
        case OutlookAppointmentEventType.Send:
        case OutlookAppointmentEventType.Close:
          
          SidebarInOutlookEventType outboundEventType;
          bool                      eventRequiresAction;

          switch ( args.EventType )
          {
            case OutlookAppointmentEventType.Delete:
              outboundEventType   = SidebarInOutlookEventType.ItemDelete;
              eventRequiresAction = args.CanBeCancelled;
              break;
            case OutlookAppointmentEventType.Write:
              outboundEventType   = SidebarInOutlookEventType.ItemWrite;
              eventRequiresAction = args.CanBeCancelled;
              break;
            case OutlookAppointmentEventType.Send:
              outboundEventType   = SidebarInOutlookEventType.Send;
              eventRequiresAction = args.CanBeCancelled;
              break;
            case OutlookAppointmentEventType.Close:
              outboundEventType   = SidebarInOutlookEventType.ItemClose;
              eventRequiresAction = args.CanBeCancelled;
              break;
            default:
              throw new ArgumentException("Translation of event type not set correctly.");
          }

          var sieEvent = new SidebarInOutlookEvent
                         {
                           SubjectObjKey = new OutlookObjKey( args.Obj.Key ),
                           EventType    = outboundEventType,
                           SeqNo        = _sequenceNo++,
                           Acknowledge  = eventRequiresAction,
                         };

          FireOutboundEvent(sieEvent);

          break;
      }
    }
    
    /// <summary>
    /// The subject key may be null here, when the latest context snapshot has no object key.
    /// </summary>
    public void SnapshotChanged(object sender, EventArgs args)
    {
      var triggerInformation = _contextProvider.SioContext.LatestContextSnapshot;
      OutlookObjKey outlookObjKey = null;
      if (triggerInformation.ObjKey != null)
        outlookObjKey = new OutlookObjKey(triggerInformation.ObjKey);
      
      var sieEvent = new SidebarInOutlookEvent
      {
        SubjectObjKey = outlookObjKey,
        EventType = SidebarInOutlookEventType.TriggerUpdated,
        SeqNo = _sequenceNo++,
        Acknowledge = false,
      };

      FireOutboundEvent(sieEvent);
    }

    /// <summary>
    /// Moves subscriptions from the old client to the new one. The state entry is created before
    /// ConnectSioLink hands this link to the client, because the HookedEvents setter ignores values
    /// while no state exists.
    /// </summary>
    private void ContextProvider_ActiveSioClientChanged(object sender, EventArgs eventArgs)
    {
      var activeSioClient = _contextProvider.ActiveSioClient;
      if(_client == activeSioClient) return;

      if (_client != null)
      {
        _client.ActiveStateNameUpdated -= Client_ActiveStateNameUpdated;
        _client.OnPageLoadEnded        -= Client_OnPageLoadEnded;
        _client.DisconnectSioLink();
      }

      _client = _contextProvider.ActiveSioClient;
      SyncClientConnectionState();

      if (_client != null)
      {
        _client.ConnectSioLink(this);
        _client.ActiveStateNameUpdated     += Client_ActiveStateNameUpdated;
        _client.OnPageLoadEnded            += Client_OnPageLoadEnded;
      }
    }

    private void Client_ActiveStateNameUpdated(object sender, EventArgs eventArgs)
    {
      SyncClientConnectionState();
    }

    /// <summary>
    /// Runs only after a load with status 200 and a hookable selection. It processes the stored
    /// show-and-action snapshot without removing it; FireOnActionFinishEvent removes it later.
    /// </summary>
    private void Client_OnPageLoadEnded(object sender, OnPageLoadEndedArgs eventArgs)
    {
      if (eventArgs.Status != 200) return;
      if (_selectedObj == null || !(SelectedItemSupportsHookEvents)) return;

      var app    = Globals.OutlookApplication;
      var objKey = _selectedObj.Key;

      if (!app.HasContextSnapshotShowAndAction(objKey)) return;

      var snapshot = app.FetchContextSnapshotShowAndAction(objKey);
      SidebarOutlookContextSnapshot.ProcessSnapshotAction(snapshot);
    }

    /// <summary>
    /// Per client|state record of hooked events, the pre-hook event queue and events awaiting a
    /// response; it starts with no hooks and queueing on.
    /// </summary>
    private class ClientConnectionState
    {
      public SidebarInOutlookEventType HookedEvents;

      public bool EventsMustBeQueued;
      public Queue<SidebarInOutlookEvent> PendingEventQueue { get; private set; }
      public IDictionary<int, SidebarInOutlookEvent> EventPendingAcknowledgement { get; private set; }

      public ClientConnectionState()
      {
        PendingEventQueue = new Queue<SidebarInOutlookEvent>();
        EventsMustBeQueued = true;
        EventPendingAcknowledgement = new Dictionary<int, SidebarInOutlookEvent>();
        HookedEvents = SidebarInOutlookEventType.None;
      }

      /// <summary>
      /// Turns queueing off for good. With hooks set, each queued event is replayed in order only
      /// if all its flags are hooked, e.g. with SelectionChange hooked a queued ParsingCompleted is
      /// dropped. With no hooks, the queue is simply emptied.
      /// </summary>
      public void ProcessPendingQueue(Action<SidebarInOutlookEvent> fireAction)
      {
        EventsMustBeQueued = false;
        if (HookedEvents != SidebarInOutlookEventType.None)
        {
          while (PendingEventQueue.Count > 0)
          {
            var sieEvent = PendingEventQueue.Dequeue();
            if ((HookedEvents & sieEvent.EventType) == sieEvent.EventType)
            {
              fireAction(sieEvent);
            }
          }
        }
        else
        {
          PendingEventQueue.Clear();
        }
      }
    }
  }
}
