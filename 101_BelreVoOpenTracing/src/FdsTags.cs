using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Tag definitions shared by the request handlers and setup code, so every span uses the same
    /// keys.
    /// </summary>
    public static class FdsTags
    {
        public static readonly IntTag JamsEntryNumber = new IntTag("jams.entry_num");

        public static readonly StringTag JamsJobName = new StringTag("jams.job_name");

        /// <summary>
        /// Only declared here; nothing shown sets it, so its value format is up to callers.
        /// </summary>
        public static readonly StringTag HttpStatusClass = new StringTag("http.status_class");

        public static readonly StringTag CallerName = new StringTag("caller.name");

        public static readonly StringTag CallerLocation = new StringTag("caller.location");

        public static readonly StringTag CallerFile = new StringTag("caller.file");

        public static readonly StringTag Env = new StringTag("env");

        /// <summary>
        /// Set once as a tracer-wide tag in Init when UseAssemblyVersionAsServiceVersion is on.
        /// </summary>
        public static readonly StringTag ServiceVersion = new StringTag("service.version");

        // This is usually the same as LimaOriginalUser unless the call came via;
        // FDS EA or FDS Lambda etc.
        public static readonly StringTag LimaUser = new StringTag("lima.user");

        /// <summary>
        /// The Lima tags below are filled from the matching X-Lima-* headers by HeadersTagHandler.
        /// </summary>
        public static readonly StringTag LimaSerial = new StringTag("lima.serial");
        public static readonly StringTag LimaOriginalUser = new StringTag("lima.original_user");
        public static readonly StringTag LimaOriginalSerial = new StringTag("lima.original_serial");
        public static readonly StringTag LimaUserType = new StringTag("lima.usertype");

        // Refers to to calls that come via TORVOZO call (aka TORVOZO CA 1.0 Wrapper)
        public static readonly StringTag FdsRequestKey = new StringTag("fds.request_key");
    }
}
