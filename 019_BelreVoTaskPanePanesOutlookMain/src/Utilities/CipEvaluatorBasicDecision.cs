namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public struct CipEvaluatorDecision
    {
        /// <summary>
        /// Sequence number of this decision; it pairs with the seqNo passed to QualifyEvent and
        /// RespondToEvent only if callers use the same numbering.
        /// </summary>
        public int SequenceNo;
        /// <summary>
        /// Typically one CipEvaluatorFact bit naming the fact this decision evaluated.
        /// </summary>
        public CipEvaluatorFact Fact;
        /// This decision outcome. False = Failed, True = Succeeded.
        public bool Outcome;
        public string Comment;
        public CipEvaluatorReason Reason;
    }

    /// <summary>
    /// Item CanBeAnalysed - validated in BuildContextActions.
    /// Meeting Valid Research Data Target - validated in BuildContextActions.
    /// 
    /// We need to be able to 
    ///     derive the option to generate research data for a meeting
    ///     derive an appropriate message to the user as to why the option is not present
    /// </summary>
    /// 
    /// <remarks>
    ///     SubjectOfEditor     I.e. the Item being considered is the subject of editor.
    ///                         Derived rather than cached in a flag because it's cheap enough to compute and will never be stale.
    /// 
    ///     MeetingsReportAvailable
    ///     MeetingNonRecurring !!! *** NO LONGER USED *** !!!
    /// </remarks>
    [System.Flags]
    public enum CipEvaluatorFact
    {
        None = 0,

        /// <summary>
        /// This is the first decision.
        /// The item/selection is a valid target for deriving context.
        /// Meetings cannot meet this pre-condition.
        /// </summary>
        ItemCanBeAnalysed = 1 << 0,

        /// <summary>
        /// Is the item being considered the subject of the opened editor, i.e. for action 
        /// on save of a meeting invite or appointment the same item (not exchange parent).
        /// </summary>
        ItemIsSubjectOfEditor = 1 << 1,

        /// <summary>
        /// Pre-condition: MS Exchange report available.
        /// </summary>
        MeetingsReportAvailable = 1 << 2,

        /// <summary>
        /// Pre-condition: Only non recurring are supported.
        /// 
        /// !!! *** NO LONGER USED *** !!!
        /// </summary>
        MeetingNonRecurring = 1 << 3,

        /// <summary>
        /// Meeting is of a type whose data is complete.
        /// </summary>
        MeetingValidResearchDataTarget = 1 << 4,

        /// <summary>
        /// Pre-Condition: Does the meeting already exist in the platform.
        /// </summary>
        MeetingHasResearchData = 1 << 5,

        /// <summary>
        /// Item was created somewhere else, e.g. in an meeting request received from another user.
        /// </summary>
        MeetingReceivedFromOther = 1 << 6,

        /// <summary>
        /// Item was created here, e.g. a new meeting created on a connected calendar.
        /// </summary>
        MeetingWasCreatedHere = 1 << 7,

        /// <summary>
        /// Pre-condition: The calendar (tree of nodes) is (at least partially) hidden.
        ///
        /// !!! *** NO LONGER USED *** !!!
        /// </summary>
        MeetingOnAvailableCalendar = 1 << 11,


        /// <summary>
        /// Pre-condition: The calendar is writable.
        /// </summary>
        MeetingOnWritableCalendar = 1 << 12,

        /// <summary>
        /// Evaluated: Can the research data be added?
        /// </summary>
        MeetingCanBeAdded = 1 << 13,

        /// <summary>
        /// Evaluated: Is that why the data is being added?
        /// </summary>
        MeetingSubjectToAdd = 1 << 14,

        /// <summary>
        /// Evaluated: Is the item an 'edited' meeting/editor?
        /// </summary>
        MeetingIsUnsaved = 1 << 15,

        /// <summary>
        /// Evaluated: Item is mail or some appointment-like item.
        /// </summary>
        MeetingIsUnsupported = 1 << 16,
    }

    /// <summary>
    /// Operators for combining facts. Not takes a single operand, while And and Or combine several.
    /// </summary>
    public enum CipEvaluatorOp
    {
        And,
        Or,
        Not,
        Exists,
    }
}
