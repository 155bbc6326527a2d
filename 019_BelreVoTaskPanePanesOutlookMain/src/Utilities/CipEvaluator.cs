#region Using directives

using BelreVo.Utilities.Office.Outlook;
using BelreVo.Chronos.Services.Research;
using System;
using System.Collections.Generic;
using System.Text;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.TaskPane.Lib;

#endregion Using directives

// Determines the set of properties available in a context-sensitive capacity on an item

// This class owns the logic of how and when they are created and determined.

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{

#region CipEvaluatorDecisionOrderComparer Class

/// <summary>
/// Subtraction cannot overflow because sequence numbers start at 1 and only grow. SortedSet also
/// treats equal sequence numbers as the same decision.
/// </summary>
public class CipEvaluatorDecisionOrderComparer : IComparer<CipEvaluatorDecision>
{
    // Note: sort by sequence indeed
    public int Compare(CipEvaluatorDecision x, CipEvaluatorDecision y)
    {
        return x.SequenceNo - y.SequenceNo;
    }
}

#endregion CipEvaluatorDecisionOrderComparer Class

#region Cip Evaluation Reason Class

// Facts can be established by virtue of the outcome of other evaluations
public class CipEvaluatorReason
{
    // Argument: an operator (exists, not, and, or) and an array of facts to test
    public CipEvaluatorFact Fact1;
    /// <summary>
    /// None when the operation takes a single fact.
    /// </summary>
    public CipEvaluatorFact Fact2;
    public CipEvaluatorOp Operation;

    public CipEvaluatorReason(CipEvaluatorFact fact)
    {
        Fact1 = fact;
        Fact2 = CipEvaluatorFact.None;
        Operation = CipEvaluatorOp.Exists;
    }

    public CipEvaluatorReason(CipEvaluatorOp op, CipEvaluatorFact fact)
    {
        Fact1 = fact;
        Fact2 = CipEvaluatorFact.None;
        Operation = op;
    }

    public CipEvaluatorReason(CipEvaluatorFact lhsFact, CipEvaluatorOp op, CipEvaluatorFact rhsFact)
    {
        Fact1 = lhsFact;
        Fact2 = rhsFact;
        Operation = op;
    }

    public override string ToString()
    {
        StringBuilder sb = new StringBuilder();
        switch (Operation)
        {
            case CipEvaluatorOp.And:
            case CipEvaluatorOp.Or:
                {
                    sb.Append(Operation);
                    sb.Append("(");
                    sb.Append(Fact1);
                    sb.Append(",");
                    sb.Append(Fact2);
                    sb.Append(")");
                    break;
                }
            case CipEvaluatorOp.Not:
                {
                    sb.Append("IsNotEstablishedFact");
                    sb.Append("(");
                    sb.Append(Fact1);
                    sb.Append(")");
                    break;
                }
            case CipEvaluatorOp.Exists:
                {
                    sb.Append("IsEstablishedFact");
                    sb.Append("(");
                    sb.Append(Fact1);
                    sb.Append(")");
                    break;
                }
        }
        return sb.ToString();
    }
}

#endregion Cip Evaluation Reason Class

#region Cip Evaluation Class

/// <summary>
/// Records each fact decision once, in order. True outcomes are also ORed into the Facts bitmask
/// used by reasoning.
/// </summary>
public class CipEvaluation
{
    // Evaluated properties
    // Done as a dictionary to avoid explictly mapping out every possible fact
    // to a member object
    readonly IDictionary<CipEvaluatorFact, CipEvaluatorDecision> _decisions;
    // Order of insertion needed later so explanation can be generated
    // in order
    int _nextDecisionSeqNo;

    CipEvaluatorFact _facts;

    #region Properties

    public CipEvaluatorFact Facts
    {
        get { return _facts; }
    }

    public ISet<CipEvaluatorDecision> DecisionsInOrder
    {
        get
        {
            // A new set is built on every read, ordered by insertion sequence.
            return new SortedSet<CipEvaluatorDecision>(_decisions.Values, new CipEvaluatorDecisionOrderComparer());
        }
    }

    #endregion Properties

    #region Constructors

    public CipEvaluation()
    {
        _decisions = new Dictionary<CipEvaluatorFact, CipEvaluatorDecision>();
        _nextDecisionSeqNo = 1;         // Sequences are one-based
        _facts = CipEvaluatorFact.None;
    }

    #endregion Constructors

    #region Methods

    #region Add Decision methods

    public void AddDecision(CipEvaluatorFact fact, bool outcome, string comment, CipEvaluatorReason reason = null)
    {
        CipEvaluatorDecision d = new CipEvaluatorDecision
        {
            SequenceNo = _nextDecisionSeqNo++,
            Fact = fact,
            Outcome = outcome,
            Comment = comment,
            Reason = reason
        };
        // Dictionary.Add throws if the same fact is decided twice. A false outcome is recorded but
        // leaves Facts unchanged.
        _decisions.Add(fact, d);
        if (outcome)
            _facts |= fact;
    }
    public void AddDecision(CipEvaluatorFact fact, bool outcome)
    {
        AddDecision(fact, outcome, null, null);
    }

    public void AddDecision(CipEvaluatorFact fact, bool outcome, CipEvaluatorReason reason)
    {
        AddDecision(fact, outcome, null, reason);
    }
    #endregion Add Decision methods
    // Fetch key values
    public CipEvaluatorDecision GetDecision(CipEvaluatorFact fact)
    {
        // Throws KeyNotFoundException for a fact with no decision; check HasDecision first.
        return _decisions[fact];
    }

    public bool HasDecision(CipEvaluatorFact fact)
    {
        return _decisions.ContainsKey(fact);
    }

    // Established the truth value of a Boolean expression (if possible)
    public void TryReasoning(CipEvaluatorFact fact, CipEvaluatorReason reason)
    {
        // We'll be null by default cause we're just not sure unless we check
        bool? outcome = null;
        switch (reason.Operation)
        {
            case CipEvaluatorOp.And:
                // A fact counts as established only when all its bits are in Facts. Undecided
                // facts count as false, so Not of an undecided fact is true. None always counts as
                // established, so an Or with None is always true.
                outcome = ((reason.Fact1 & _facts) == reason.Fact1) && ((reason.Fact2 & _facts) == reason.Fact2);
                break;
            case CipEvaluatorOp.Or:
                outcome = ((reason.Fact1 & _facts) == reason.Fact1) || ((reason.Fact2 & _facts) == reason.Fact2);
                break;
            case CipEvaluatorOp.Not:
                outcome = !((reason.Fact1 & _facts) == reason.Fact1);
                break;
            case CipEvaluatorOp.Exists:
                outcome = ((reason.Fact1 & _facts) == reason.Fact1);
                break;
        }

        // Only an operation outside the four cases leaves the fact undecided.
        if (outcome.HasValue)
            AddDecision(fact, outcome.Value, reason);
    }

    public void AddFact(CipEvaluatorFact fact, string comment = null)
    {
        AddDecision(fact, true, comment, null);
    }

    public void Explain()
    {
        ISet<CipEvaluatorDecision> decisions = DecisionsInOrder;
        string nl = Environment.NewLine;        // Not the same as a CR here
        StringBuilder sb = new StringBuilder();
        sb.Append("--- BEGIN EXPLANATION ---");
        sb.Append(nl);
        foreach (var d in decisions)
        {
            sb.Append("[");
            sb.Append(d.SequenceNo);
            sb.Append("] ");
            if (d.Reason == null)
            {
                sb.Append("Fact presented as ");
                sb.Append(d.Outcome);
                sb.Append(": ");
                sb.Append(d.Fact);
                if (!String.IsNullOrEmpty(d.Comment))
                {
                    sb.Append(" - ");
                    sb.Append(d.Comment);
                }
            }
            else
            {
                sb.Append("Fact established as ");
                sb.Append(d.Outcome);
                sb.Append(": ");
                sb.Append(d.Fact);
                sb.Append(" due to ");
                sb.Append(d.Reason);
                sb.Append(" being ");
                sb.Append(d.Outcome);
                if (!String.IsNullOrEmpty(d.Comment))
                {
                    sb.Append(" - ");
                    sb.Append(d.Comment);
                }
            }
            sb.Append(nl);
        }
        sb.Append("--- END OF EXPLANATION ---");
        sb.Append(nl);
        // The explanation is written at debug level only.
        TPLogger.Debug(sb.ToString());
    }

    #endregion Methods
}

#endregion Cip Evaluation Class

#region Cip Evaluator Class

/// <summary>
/// Derives the context-item properties of the selected item from facts about it. It also holds the
/// set of item keys queued for adding research data.
/// </summary>
public class CipEvaluator
{
    public const String DebugSettingPath = "FENDEMEX";
    public const String DebugSettingKeyName = "AtlasLog";

    AtlasLoggingLevel _loggingLevel;

    readonly ISet<OutlookObjKey> _itemKeysMarkedForAddition;

    readonly IFeaturesSource _featuresSource;

    public CipEvaluator(IFeaturesSource featuresSource)
    {
        _featuresSource = featuresSource;
        _itemKeysMarkedForAddition = new HashSet<OutlookObjKey>();
        FetchCurrentLoggingLevel();
    }

    // Logging level
    void FetchCurrentLoggingLevel()
    {
        // If the settings read throws, the level stays LogNone and Explain is never called.
        _loggingLevel = AtlasLoggingLevel.LogNone;
        FDSSettingsClass fdsSettings = new FDSSettingsClass();
        try
        {
            int tmpVal = (int)_loggingLevel;
            fdsSettings.open(DebugSettingPath, (int)FDSSettingsConstants.FDS_RA, (int)FDSSettingsConstants.FDS_MP);
            fdsSettings.getDWORDValue(DebugSettingKeyName, out tmpVal);
            fdsSettings.close();
            _loggingLevel = (AtlasLoggingLevel)tmpVal;
        }
        catch (Exception ex)
        {
            TPLogger.Debug(ex);
        }
    }

    // Actions
    public void MarkAsIntendedForAddition(OutlookObjKey objKey)
    {
        // Marking twice has no further effect.
        if (_itemKeysMarkedForAddition.Contains(objKey))
            return;
        _itemKeysMarkedForAddition.Add(objKey);
    }

    public void RemoveFromAdditionList(OutlookObjKey objKey)
    {
        if (!_itemKeysMarkedForAddition.Contains(objKey))
            return;
        _itemKeysMarkedForAddition.Remove(objKey);
    }


    // Evaluation
    CipEvaluation EvaluateAppointment(OutlookAppointment appointment)
    {
        CipEvaluation eval = new CipEvaluation();

        // Do we have permissions for this? Proceed if so.
        Feature meetings = _featuresSource.AvailableFeatures.Fetch("Meetings");
        if (meetings != null && meetings.IsEnabled)
            eval.AddFact(CipEvaluatorFact.MeetingsReportAvailable);

        // Can we add research data?
        if (eval.Facts.HasFlag(CipEvaluatorFact.MeetingsReportAvailable))
        {
            // Non-recurring items
            bool msgTypeIsRecurring = appointment.Recurrence != OutlookAppointmentRecurrence.None;
            if (!msgTypeIsRecurring)
                eval.AddFact(CipEvaluatorFact.MeetingNonRecurring);
            // A recurring meeting records this decision as false.
            eval.TryReasoning(CipEvaluatorFact.MeetingValidResearchDataTarget, new CipEvaluatorReason(CipEvaluatorFact.MeetingNonRecurring));
        }

        // Check if this is one of ours
        ResearchMeetingAdapter adapter = new ResearchMeetingAdapter(appointment);
        if (adapter.HasResearchData())
            eval.AddFact(CipEvaluatorFact.MeetingHasResearchData);

        // Items that already carry research data skip the ownership and writability checks.
        // MeetingCanBeAdded then stays undecided, which means false.
        if (!eval.Facts.HasFlag(CipEvaluatorFact.MeetingHasResearchData))
        {
            // Check if is not ours
            if (appointment.WasReceivedFromSomeoneElse ||
                // Second check because the appointment may include research data though not sent via prior version
                // of TP that used a different user ID tag
                (appointment.HasThirdPartyID.HasValue && appointment.HasThirdPartyID.Value == true))
            {
                eval.AddFact(CipEvaluatorFact.MeetingReceivedFromOther);
            }
            // By declaring this not here the  way this reads what the tests are for: this is saying the message is here if ITS NOT a received event from someone else.
            // Messages that represent a response to an event we sent out are also out here. Right now the app supports our ID being read-only but in the future may want to exempt this situation
            // In practice, of course, the Exchange client will refuse to add an item to the calendar it was received from another user on so this is already protected at that layer
            eval.TryReasoning(CipEvaluatorFact.MeetingWasCreatedHere, new CipEvaluatorReason(CipEvaluatorOp.Not, CipEvaluatorFact.MeetingReceivedFromOther));
            // A third-party ID marks the meeting both received from someone else and unsupported.
            if (appointment.HasThirdPartyID.HasValue)
                if (appointment.HasThirdPartyID.Value)
                {
                    eval.AddFact(CipEvaluatorFact.MeetingIsUnsupported);
                }
            // Modifying stuff
            if (eval.Facts.HasFlag(CipEvaluatorFact.MeetingWasCreatedHere))
            {
                string name = null;
                bool bVal = false;
                OutlookAppointmentPermissions perms = appointment.Permissions;
                if (perms != null)
                {
                    name = "Permissions on Calendar: " + perms;
                    bVal = perms.CanBeModified;
                }
                else
                    name = "Unable to determine calendar permissions";
                // Unknown permissions are recorded as not writable, with the reason text.
                eval.AddDecision(CipEvaluatorFact.MeetingOnWritableCalendar, bVal, name, null);
            }

            // Can we add? Not if ran without RD permissions
            eval.TryReasoning(CipEvaluatorFact.MeetingCanBeAdded, new CipEvaluatorReason(CipEvaluatorFact.MeetingsReportAvailable, CipEvaluatorOp.And, CipEvaluatorFact.MeetingOnWritableCalendar));
        }
        // Checked regardless of the outcome of the earlier facts.
        if (_itemKeysMarkedForAddition.Contains(appointment.Key))
            eval.AddFact(CipEvaluatorFact.MeetingSubjectToAdd);
        if (appointment.IsUnsaved)
            eval.AddFact(CipEvaluatorFact.MeetingIsUnsaved);
        return eval;
    }

    /// <summary>
    /// Each established fact sets one property bit. Facts without a mapping are ignored.
    /// </summary>
    public ContextItemProperties SetPropertiesFromFacts(CipEvaluatorFact facts)
    {
        ContextItemProperties props = ContextItemProperties.None;
        if (facts.HasFlag(CipEvaluatorFact.ItemCanBeAnalysed))
            props |= ContextItemProperties.CanBeAnalysed;
        if (facts.HasFlag(CipEvaluatorFact.ItemIsSubjectOfEditor))
            props |= ContextItemProperties.IsSubjectOfEditor;
        if (facts.HasFlag(CipEvaluatorFact.MeetingValidResearchDataTarget))
            props |= ContextItemProperties.ValidResearchDataTarget;
        if (facts.HasFlag(CipEvaluatorFact.MeetingCanBeAdded))
            props |= ContextItemProperties.CanAddResearchData;
        if (facts.HasFlag(CipEvaluatorFact.MeetingHasResearchData))
            props |= ContextItemProperties.HasResearchData;
        if (facts.HasFlag(CipEvaluatorFact.MeetingIsUnsaved))
            props |= ContextItemProperties.IsUnsaved;
        if (facts.HasFlag(CipEvaluatorFact.MeetingSubjectToAdd))
            props |= ContextItemProperties.SubjectOfRequestDataAdditionRequest;
        if (facts.HasFlag(CipEvaluatorFact.MeetingIsUnsupported))
            props |= ContextItemProperties.IsUnsupported;
        if (facts.HasFlag(CipEvaluatorFact.MeetingWasCreatedHere))
            props |= ContextItemProperties.WasCreatedThere;
        if (facts.HasFlag(CipEvaluatorFact.MeetingOnWritableCalendar))
            props |= ContextItemProperties.OnWritableCalendar;
        return props;
    }

    /// <summary>
    /// Only messages and appointments are evaluated. Any other type, or an appointment that is not
    /// an OutlookAppointment, returns None even when the interface is writable.
    /// </summary>
    public ContextItemProperties Evaluate(OutlookItem item, bool isInterfaceWritable)
    {
        OutlookObjType objType = item.Type;
        ContextItemProperties output = ContextItemProperties.None;
        // Actual object type logic
        CipEvaluation ev = null;
        switch (objType)
        {
            case OutlookObjType.Message:
                {
                    ev = new CipEvaluation();
                    ev.AddFact(CipEvaluatorFact.ItemCanBeAnalysed);
                    break;
                }
            case OutlookObjType.Appointment:
                {
                    // Now we de-reference to the more concrete type
                    OutlookAppointment appObj = item as OutlookAppointment;
                    if (appObj != null)
                        ev = EvaluateAppointment(appObj);
                    break;
                }
        }
        // If we're in writable mode, anything going in that mode can be the subject of an item editor
        if (isInterfaceWritable && ev != null)
            ev.AddFact(CipEvaluatorFact.ItemIsSubjectOfEditor);

        if (ev != null)
        {
            output = SetPropertiesFromFacts(ev.Facts);
            // Relies on the enum ordering, where every level above LogNone logs.
            if (_loggingLevel > AtlasLoggingLevel.LogNone)
                ev.Explain();
        }
        return output;
    }
}

#endregion Cip evaluator Class

}
