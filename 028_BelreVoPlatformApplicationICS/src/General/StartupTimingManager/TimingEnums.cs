/*
 * Defines bit-flag enums for choosing which timing areas to measure and how to print results, plus
 * a two-value startup kind enum whose Description attributes carry upper-case text labels.
 */
using System;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.General.StartupTimingManager
{
    [Flags]
    public enum TimingMode
    {
        /// <summary>
        /// Zero means no bits set; note that HasFlag(None) returns true for every value.
        /// </summary>
        None = 0,
        Startup = 1 << 0, // 1
        ServiceCalls = 1 << 1, // 2
        BatchingService = 1 << 2 // 4
    };

    [Flags]
    public enum PrintFlags
    {
        None = 0,
        PrintByThreads = 1 << 0, // 1
        PrintBySections = 1 << 1, // 2
        PrintXml = 1 << 2, //4
        /// <summary>
        /// Combined members are bitwise ORs, so each one still matches its parts: for example, 5
        /// includes PrintByThreads (1) and PrintXml (4) but not PrintBySections (2).
        /// </summary>
        PrintByThreadsAndSections = PrintByThreads | PrintBySections, // 3
        PrintByThreadsAndXml = PrintByThreads | PrintXml, // 5
        PrintBySectionsAndXml = PrintBySections | PrintXml, // 6
        PrintByThreadsSectionsAndXml = PrintByThreads | PrintBySections | PrintXml, // 7
    }

    internal enum StartupType
    {
        [Description("COLD")]
        Cold,
        [Description("WARM")]
        Warm
    }
}
