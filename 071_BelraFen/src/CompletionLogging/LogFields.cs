using BelreVo.Utilities.Atlas.Settings.CompletionLogging;

namespace BelraFen.CompletionLogging
{
    public static class LogFields
    {
        // The biggest piece of the log data format is
        // the actual structure and contents of the log data.
        // This is versioned.
        public const int FieldsVersion = 1;

        // The mapping guides the transformation of the log data.
        // This is also versioned separately.
        public const int MappingVersion = 0;

        /// <summary>
        /// Internal, unlike the other names, so only this assembly refers to the completion
        /// container by this string.
        /// </summary>
        internal const string CompletionContainerName = "atlas_completion";
        public const string OperationLogEventName = "atlasSreOperation";

        /// <summary>
        /// These strings are the keys written into logged operation data; renaming one changes the
        /// log format, which FieldsVersion tracks.
        /// </summary>
        public static class Field
        {
            public const string SreSubFields = "atlasSre";
            public const string CoiComponent = "COIComponent";
            public const string ActionId = "ActionID";
            public const string IncludeInSre = "includeInSre";
            public const string Application = "APP";
            public const string AppPid = "appPid";
        }
    }
}
