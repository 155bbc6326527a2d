/*
 * Gives the extractor one static logging entry point. Every static method forwards to a single
 * OfficeExtractorLoggerImpl instance, whose overrides set the event names, source name and
 * failsafe file that the base Logger uses. Write calls carry a level, a message, an optional
 * exception and a call-depth offset, which is a stack-trace level minus 3. Each wrapper is marked
 * NoInlining, which keeps it as its own frame on the call stack.
 */
using System;
using System.Collections.Generic;
using System.Runtime;
using System.Runtime.CompilerServices;
using BelreVo.Interop.AtlasLogging;
using BelreVo.Utilities.Atlas;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

public static class OfficeExtractorLogger
{
    private static readonly OfficeExtractorLoggerImpl Logger = new OfficeExtractorLoggerImpl();

    /// <summary>
    /// Offsets are the level minus 3: the default level 3 gives offset 0, and passing
    /// CallingRoutineStackFrame (4) to an overload taking stackTraceLevel gives offset 1.
    /// </summary>
    public const int
        DefaultStackTraceBackLevel = 3,
        CallingRoutineStackFrame = 4;

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Usage(string eventName, Dictionary<string, string> usageDetails)
    {
        Logger.LogUsage(eventName, usageDetails);
    }

    /// <summary>
    /// Forwards unchanged; props and usageEventName stay null when omitted.
    /// </summary>
    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void LogTiming(
        string eventName,
        float elapsedTimeInSeconds,
        string applicationName,
        string applicationVersion,
        Dictionary<string, string>? props = null,
        string? usageEventName = null)
    {
        Logger.LogTiming(eventName, elapsedTimeInSeconds, applicationName, applicationVersion, props, usageEventName);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Debug(string message, Exception? ex = null)
    {
        Logger.Write(AtlasLoggingLevel.Debug, message, ex, DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Debug(Exception ex)
    {
        // Exception-only overloads pass a null message along with the exception.
        Logger.Write(AtlasLoggingLevel.Debug, null, exception: ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Info(string message, Exception? ex = null)
    {
        Logger.Write(AtlasLoggingLevel.Info, message, ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Info(Exception ex)
    {
        Logger.Write(AtlasLoggingLevel.Info, null, exception: ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Warn(string message, Exception? ex = null)
    {
        Logger.Write(AtlasLoggingLevel.Warn, message, ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Warn(Exception ex)
    {
        Logger.Write(AtlasLoggingLevel.Warn, null, exception: ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Warn(string message, int stackTraceLevel)
    {
        // Unlike the other Warn overloads, no exception is passed, and the offset follows the
        // caller's level, e.g. 5 gives 2.
        Logger.Write(AtlasLoggingLevel.Warn, message, callDepthOffset: stackTraceLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Error(string message, Exception? ex = null)
    {
        Logger.Write(AtlasLoggingLevel.Error, message, ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Error(string message, int stackTraceLevel)
    {
        Logger.Write(AtlasLoggingLevel.Error, message, callDepthOffset: stackTraceLevel - 3);
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static void Error(Exception ex)
    {
        Logger.Write(AtlasLoggingLevel.Error, null, exception: ex, callDepthOffset: DefaultStackTraceBackLevel - 3);
    }
}

/// <summary>
/// Settings the base Logger reads through these overrides: inner exceptions are included,
/// LogRepeatedErrors is off, and exception parts are joined with a newline.
/// </summary>
internal class OfficeExtractorLoggerImpl : Logger
{
    protected override bool LogInnerExceptions => true;

    protected override bool LogRepeatedErrors => false;

    protected override string ExceptionDelimiter => "\n";

    protected override string SourceFilename => "OfficeExtractor";

    protected override string ErrorEventName => "OfficeExtractorError";

    /// <summary>
    /// File name the base class uses for its failsafe log; no directory is given here.
    /// </summary>
    protected override string FailsafeLog => "OfficeExtractorFailsafeLog.log";

    protected override string TimingEventName => "OfficeExtractorTiming";
}
