/*
 * Tags span builders and spans with the caller's member name, file and line, passing the file path
 * through the configured sanitizer. GenerateSanitizeCallerFile builds such a sanitizer by cutting
 * paths at an offset found in its own caller's path.
 */
using OpenTracing;
using System;
using System.Runtime.CompilerServices;

namespace BelreVo.OpenTracing
{
    public static class CallerTagsHandler
    {
        /// <summary>
        /// The compiler fills in the file and line at the call site.
        /// OpenTracingSetup.Config.SanitizeCallerFile cleans the file before it is tagged.
        /// </summary>
        public static ISpanBuilder WithCallerFileAndLineTag(
            this ISpanBuilder spanBuilder,
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return spanBuilder
                .WithTag("caller.file", OpenTracingSetup.Config.SanitizeCallerFile(callerFile))
                .WithTag("caller.line", callerLine);
        }

        public static ISpan TagCallerFileAndLine(
            this ISpan span,
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return span
                .SetTag("caller.file", OpenTracingSetup.Config.SanitizeCallerFile(callerFile))
                .SetTag("caller.line", callerLine);
        }

        /// <summary>
        /// Identity sanitizer. It is also what GenerateSanitizeCallerFile returns when the marker
        /// is not found.
        /// </summary>
        public static string DefaultSanitizeCallerFile(string callerFile)
        {
            return callerFile;
        }

        /// <summary>
        /// The offset is measured once, on the path of the file calling this method. For example,
        /// "C:\build\repo\src\Setup.cs" with "src" gives 14, so "C:\build\repo\src\Foo.cs" later
        /// becomes "src\Foo.cs", or "src/Foo.cs" with the swap. Paths no longer than the offset
        /// pass through unchanged.
        /// </summary>
        public static Func<string, string> GenerateSanitizeCallerFile(
            string relPathToRetainFrom, bool swapBackSlashWithSlash = false,
            [CallerFilePath] string callerFile = "")
        {
            var pos = callerFile.IndexOf(relPathToRetainFrom, StringComparison.Ordinal);
            if (pos == -1)
                return DefaultSanitizeCallerFile;

            return swapBackSlashWithSlash
                ? (file => file.Length > pos ? file.Substring(pos).Replace('\\', '/') : file)
                : (Func<string, string>) (file => file.Length > pos ? file.Substring(pos) : file);
        }

        /// <summary>
        /// Adds the separate name, file and line tags, not the combined caller.location tag of the
        /// obsolete variants.
        /// </summary>
        public static ISpanBuilder WithCallerInfoTags2(
            this ISpanBuilder spanBuilder,
            [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return spanBuilder
                .WithCallerTag(callerName)
                .WithCallerFileAndLineTag(callerFile, callerLine);
        }

        public static ISpan TagCallerInfo2(
            this ISpan span,
            [CallerMemberName] string callerName = "",
            [CallerFilePath] string callerFile = "",
            [CallerLineNumber] int callerLine = 0)
        {
            return span
                .TagCaller(callerName)
                .TagCallerFileAndLine(callerFile, callerLine);
        }
    }
}
