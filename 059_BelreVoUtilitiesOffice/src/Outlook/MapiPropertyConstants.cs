namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// MAPI property tags (the property id part) that MapiProperty.GetPropertyTagName composes.
    /// </summary>
    static class MapiPropertyTag
    {
        public const int PR_SENDER_EMAIL_ADDRESS = 0x0C1F;
        public const int PR_ATTACH_DATA_BIN = 0x3701;
        public const int PR_ATTACH_CONTENT_ID = 0x3712;
        public const int PR_ATTACH_CONTENT_LOCATION = 0x3713;
        public const int PR_ATTACH_FLAGS = 0x3714;
    }

    /// <summary>
    /// MAPI property types, under their MAPI names.
    /// </summary>
    static class MapiPropertyType
    {
        public const int PT_LONG = 0x0003;
        public const int PT_STRING8 = 0x001E;
        public const int PT_UNICODE = 0x001F;
        public const int PT_BINARY = 0x0102;
    }

    /// <summary>
    /// MAPI property types, under their protocol names.
    /// </summary>
    static class PropType
    {
        public const int PtypInteger = 0x0003;
        public const int PtypBoolean = 0x000B;
        public const int PtypString = 0x001F;
        public const int PtypTime = 0x0040;
    }

    /// <summary>
    /// MAPI property tags under their protocol names.
    /// </summary>
    static class PidID
    {
        public const int PidTagSentRepresentingSmtpAddress = 0x5D02;
    }

    /// <summary>
    /// Named properties of the appointment property set {00062002-0000-0000-C000-000000000046}:
    /// the appointment's state flags (bit 0x2: received), whether invitations were sent, and the
    /// original start of an exception to a series.
    /// </summary>
    static class OUTSHARING
    {
        public const int PidNameidprivate_IconIndex = 0x8217;
        public const int DispidFWasUpdated = 0x8229;
        public const int PidNameidprivate_OrigDate = 0x8228;
    }
}
