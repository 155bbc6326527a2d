using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    [Flags]
    public enum ContextItemProperties
    {
        /// <summary>
        /// Bits 1 to 0x200 are each a single flag so they can be combined. They do not line up with
        /// CipEvaluatorFact bits (for example IsSubjectOfEditor is 0x10 here but 1 &lt;&lt; 1
        /// there), so mapping between the two enums must go member by member, never by casting.
        /// </summary>
        CanBeAnalysed = 1, // NOT FETCHED by ADAAS - passed independently

        // FETCHED by ADAAS
        ValidResearchDataTarget = 2,			// I.e. An appointment for which we can generate research data
        CanAddResearchData = 4,					// I.e. CIP-04 met; the probability, the data, and the user are all valid
        HasResearchData = 8 , 					// I.e. Does the platform node instance already exist
        IsSubjectOfEditor = 0x00000010 , 		// I.e. The item under consideration is the one being saved by the user
        SubjectOfRequestDataAdditionRequest = 0x00000020, // I.e. The item is subject of [need] to generate research data; inferring that CIP-04 was also met.

        // DERIVED in Outlook host - for now - ignored by ADAAS
        IsUnsaved = 0x00000040,
        /// <summary>
        /// Shares bit 0x80 with no other member; new members must continue from 0x400.
        /// </summary>
        IsUnsupported = 0x00000080,				// IF we can't compute anything in Outlook, we'll enhance IsUnsupported to no search parent
        WasCreatedThere = 0x00000100,
        OnWritableCalendar = 0x00000200,

        None = 0,
        // The context manager's names: research data may be added, and a request to add it.
        DataAdditionAllowed = CanAddResearchData,
        DataAdditionRequestAvailable = SubjectOfRequestDataAdditionRequest,
    }
}
