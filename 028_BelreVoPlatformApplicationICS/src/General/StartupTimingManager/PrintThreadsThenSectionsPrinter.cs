/*
 * Writes a timer database to a stream as CSV text. The output starts with one header row, followed
 * by a block for each thread tag in the order UI, Model, Agnostic. Each block has a thread summary
 * row, then a row for each section, with one row per message under that section. Row positions are
 * computed by hand from the number of rows each block returns. The CSV text, followed by two
 * newlines, is written to the stream as UTF-8; the stream is not closed here.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General.StartupTimingManager
{
    public class PrintThreadsThenSectionsPrinter : ITokenTimerDatabasePrinter
    {
        private readonly Stream _outStream;

        public PrintThreadsThenSectionsPrinter(Stream outStream)
        {
            Contract.Requires(outStream != null);
            Contract.Requires(outStream.CanWrite);
            _outStream = outStream;
        }

        public void Print(TokenTimerDatabase database, int instanceId, Guid guid)
        {
            Contract.Requires(database != null);
            PrintBySections(database, _outStream, instanceId, guid);
        }

        private static void PrintBySections(TokenTimerDatabase database, Stream outStream, int instanceId, Guid guid)
        {
            var writer = new CSVWriter();

            // Keep track of which row we need to print to in the spreadsheet file.
            var currentLine = checked(writer.LastRowWrittenTo + 1);

            // The header goes at LastRowWrittenTo + 1, which is currentLine, because nothing has
            // been written yet. The UI block starts on the row just below it.
            InsertHeaderRow(writer, instanceId, guid);
            var printingCounterThreadOne = PrintMessageByThreadThenSection(database, writer, @"UI Thread", ThreadTag.UIThread, checked(currentLine + 1));
            // Leaves one blank row after each non-empty block. Example: a UI block that returns 7
            // fills rows currentLine+1 through currentLine+7, leaves currentLine+8 empty, and
            // starts the Model block at currentLine+9. An empty thread returns 0, so only the
            // blank row remains.
            var dbScootDownUiThread = checked(currentLine + printingCounterThreadOne + 2);
            var printingCounterThreadTwo = PrintMessageByThreadThenSection(database, writer, "Model Thread", ThreadTag.ModelThread, dbScootDownUiThread);
            var dbScootDownModelThread = checked(dbScootDownUiThread + printingCounterThreadTwo + 1);

            PrintMessageByThreadThenSection(database, writer, "Agnostic Thread", ThreadTag.AgnosticThread, dbScootDownModelThread);

            var fileStreamToWrite = writer.ToString() + "\n\n";
            var bytes = Encoding.UTF8.GetBytes(fileStreamToWrite);
            outStream.Write(bytes, 0, bytes.Length);
        }

        private static void InsertHeaderRow(CSVWriter writer, Int32 instanceId, Guid guid)
        {
            var sessionInfoRowIndex = checked(writer.LastRowWrittenTo + 1);

            writer[sessionInfoRowIndex, 0] = $"Instance ID [{instanceId}] | Session GUID [{guid}]";
            writer[sessionInfoRowIndex, 1] = "Start Time (ms)";
            writer[sessionInfoRowIndex, 2] = "End Time (ms)";
            writer[sessionInfoRowIndex, 3] = "Delta Time (End Time - Start Time)";
            writer[sessionInfoRowIndex, 4] = "Time Spent in Thread/Section (Conservative)";
        }

        private static int PrintMessageByThreadThenSection(TokenTimerDatabase database, CSVWriter writer, string threadName, ThreadTag tag, int headerRow)
        {
            // The thread's start and end times are taken from its first and last sections, so this
            // assumes the sections come back in time order.
            var sections = database.GetMessagesByThreadThenBySections(tag);
            var conservativeTimeSpentInSections = CalculateConservativeTimeSpentInSections(sections);

            // The per-section dictionary is built before this check, but for an empty thread it is
            // empty and unused. Nothing is written and no rows are used.
            if (!sections.Any())
            {
                return 0;
            }

            var threadStart = sections.First().StartTime;
            var threadEnd = sections.Last().EndTime;

            writer[headerRow, 0] = threadName;
            writer[headerRow, 1] = threadStart.ToString(CultureInfo.InvariantCulture);
            writer[headerRow, 2] = threadEnd.ToString(CultureInfo.InvariantCulture);
            writer[headerRow, 3] = checked(threadEnd - threadStart).ToString(CultureInfo.InvariantCulture);
            // The thread's conservative time is the sum of the conservative times of its sections.
            writer[headerRow, 4] = conservativeTimeSpentInSections.Sum(p => p.Value).ToString(CultureInfo.InvariantCulture);

            var counter = 0;

            foreach (var section in sections)
            {
                // Row math example: the first section sits at headerRow+1 and its 3 messages at
                // headerRow+2 to headerRow+4, so counter becomes 4. The next section then sits at
                // headerRow+5.
                var messageRow = checked(headerRow + counter + 1);
                var sectionStart = section.StartTime;
                var sectionEnd = section.EndTime;

                writer[messageRow, 0] = string.Format("Section: {0}", section.Token);
                writer[messageRow, 1] = sectionStart.ToString(CultureInfo.InvariantCulture);
                writer[messageRow, 2] = sectionEnd.ToString(CultureInfo.InvariantCulture);
                writer[messageRow, 3] = checked(sectionEnd - sectionStart).ToString(CultureInfo.InvariantCulture);
                writer[messageRow, 4] = conservativeTimeSpentInSections[section].ToString(CultureInfo.InvariantCulture);

                var counterTwo = 0;

                foreach (var message in section.Messages)
                {
                    var contentRow = checked(messageRow + counterTwo + 1);
                    writer[contentRow, 0] = message.Content;
                    writer[contentRow, 1] = message.Milliseconds.ToString(CultureInfo.InvariantCulture);
                    counterTwo = checked(counterTwo + 1);
                }

                counter = checked(counter + (counterTwo + 1));
            }

            // Counts the thread row plus every section and message row, so the caller can place
            // the next block. For example, sections with 3 and 1 messages give 6 + 1 = 7.
            return checked(counter + 1);
        }

        private static IDictionary<TimerSection, long> CalculateConservativeTimeSpentInSections(IEnumerable<TimerSection> sections)
        {
            // Each TimerSection is used as a dictionary key, so the same section appearing twice
            // would make ToDictionary throw.
            return sections.ToDictionary(
                                         k => k,
                                         CalculateConservativeTimeSpentInSection
                                     );
        }

        private static long CalculateConservativeTimeSpentInSection(TimerSection section)
        {
            // Groups messages by slice and adds up each slice's span from its earliest to its
            // latest message. Example: slice A at 100 and 130 plus slice B at 200, 250 and 260
            // gives 30 + 60 = 90. Gaps between slices and single-message slices add nothing.
            return section
                .Messages
                .GroupBy(m => m.SliceId)
                .Sum(g =>
                {
                    var startOfSlice = g.Min(t => t.Milliseconds);
                    var endOfSlice = g.Max(t => t.Milliseconds);
                    return  checked(endOfSlice - startOfSlice);
                });
        }
    }
}
