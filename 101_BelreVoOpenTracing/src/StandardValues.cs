using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    /// <summary>
    /// Constants for common tags
    /// </summary>
    public static class Values
    {
        /// <summary>Development environment.</summary>
        public const string EnvDevel = "devel";
        /// <summary>Staging environment.</summary>
        public const string EnvStaging = "staging";
        /// <summary>Production environment.</summary>
        public const string EnvProduction = "production";

        /// <summary>Error key for boolean representation</summary>
        /// <remarks>
        /// <para>We use the <code>Bool</code> tag here to set the error key.</para>
        /// <para>This constant allows reuse in <code>bool</code> tags directly, without using the
        /// <see cref="Tags.Error"/> property.</para>
        /// </remarks>
        public static readonly string Error = Tags.Error.Key;
    }

    /// <summary>
    /// Constants to assist with common log key names
    /// </summary>
    public static class LogNames
    {
        /// <summary>Log key for inner exception (exists with <header href="https://msdn.microsoft.com/en-us/library/kwzxs42x(v=vs.110).aspx" /> text but .Net object exists too)</summary>
        /// <value><code>error.inner_exception</code></value>
        /// <seealso href="https://msdn.microsoft.com/en-us/library/system.exception.innerexception.aspx"/>
        public const string InnerException = "error.inner_exception";
        /// <summary>Log key for <seealso href="https://msdn.microsoft.com/en-us/library/system.aggregateexception.innerexceptions.aspx#P:System.AggregateException.InnerExceptions"/></summary>
        /// <value><code>error.inner_exceptions</code></value>
        public const string InnerExceptions = "error.inner_exceptions";

        /// <summary>Log key to represent exception <header>HResult</header>.</summary>
        /// <value><code>error.hresult</code></value>
        /// <seealso href="https://msdn.microsoft.com/en-us/library/system.exception.hresult.aspx"/>
        public const string HResult = "error.hresult";

        /// <summary>Log key to hold <header via="CallerMemberName" /> attribute for reflection logging on exception</summary>
        /// <value><code>caller.name</code></value>
        /// <seealso href="https://msdn.microsoft.com/en-us/library/dn972910(v=vs.110).aspx"/>
        public const string CallerName = "caller.name";
        /// <summary>Log key to hold <header via="CallerFilePath"/> attribute for reflection logging on exception</summary>
        /// <value><code>caller.file</code></value>
        /// <seealso href="https://msdn.microsoft.com/en-us/library/dn972910(v=vs.110).aspx"/>
        public const string CallerFile = "caller.file";
        /// <summary>Log key to hold <header via="CallerLineNumber"/> attribute for reflection logging on exception</summary>
        /// <value><code>caller.line</code></value>
        /// <seealso href="https://msdn.microsoft.com/en-us/library/dn972910(v=vs.110).aspx"/>
        public const string CallerLine = "caller.line";
    }

    /// <summary>
    /// Duplicate definition due to missing Java definition
    /// </summary>
    public enum SpanKind
    {
        /// <summary>
        /// Service identifies as client
        /// </summary>
        Client,
        /// <summary>
        /// Service identifies as serveer
        /// </summary>
        Server
    }

    /// <summary>
    /// Supporting definitions last updated 1/10/2020
    /// </summary>
    public static class TagNames
    {
        public const string JamsJobName = "jams.job_name";
        public const string JamsEntryNumber = "jams.entry_num";
        public const string HttpStatusClass = "http.status_class";
        public const string CallerName = LogNames.CallerName;
        public const string CallerFile = LogNames.CallerFile;
        public const string CallerLine = LogNames.CallerLine;
        public const string CallerLocation = "caller.location";
        public const string Env = "env";
        public const string ServiceVersion = "service.version";
        public const string LimaUser = "lima.user";
        public const string LimaSerial = "lima.serial";
        public const string LimaOriginalUser = "lima.original_user";
        public const string LimaOriginalSerial = "lima.original_serial";
        public const string LimaUserType = "lima.usertype";
        public const string FdsRequestKey = "fds.request_key";
    }
}
