using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General.StartupTimingManager
{
	/// <summary>
	/// Class for printing the timer database.
	/// Prints all timer messages (in time order) associates with a particular thread.
	/// Prints CSV file format.
	/// </summary>
	public class PrintByThreadsPrinter : ITokenTimerDatabasePrinter
	{
		private readonly Stream _outStream;

		//Prints the timer messages by thread group tag in order of occurrence.
		public PrintByThreadsPrinter(Stream outStream)
		{
			Contract.Requires(outStream != null);
			Contract.Requires(outStream.CanWrite);
			_outStream = outStream;
		}

		/// <summary>
		/// Print the timer database.
		/// </summary>
		/// <param name="database">The timer database to print.</param>
		/// <param name="instanceId">The instance ID.</param>
		/// <param name="guid">The session GUID.</param>
		public void Print(TokenTimerDatabase database, int instanceId, Guid guid)
		{
			Contract.Requires(database != null);
			PrintByThreads(database, _outStream, instanceId, guid);
		}

		private static void PrintByThreads(TokenTimerDatabase database, Stream outStream,
			int instanceId, Guid guid)
		{
			// Rows are addressed by absolute index from the writer's last written row, so each
			// section's start row is computed from the row counts returned by the section before
			// it.
			CSVWriter writer = new CSVWriter();
			var nextUnwrittenRow = writer.LastRowWrittenTo + 1;

			InsertHeaderRow(writer, instanceId, guid);
			var uiThreadRows = PrintMessageByThread(database, writer, "UI Thread",
				ThreadTag.UIThread, nextUnwrittenRow + 1);
			// One blank row separates the UI and model sections. Example: with nextUnwrittenRow 0
			// and 3 UI rows starting at row 1, the model section starts at row 5, leaving row 4
			// empty.
			var modelThreadFirstRow = nextUnwrittenRow + uiThreadRows + 2;
			var modelThreadRows = PrintMessageByThread(database, writer, "Model Thread",
				ThreadTag.ModelThread, modelThreadFirstRow);
			// A section with no messages returns 0, so the next section starts right after the
			// previous one with no extra gap for it.
			var agnosticStartRow = modelThreadFirstRow + modelThreadRows + 1;
			PrintMessageByThread(database, writer, "Agnostic Thread", ThreadTag.AgnosticThread,
				agnosticStartRow);

			// The whole CSV is built in memory and written once as UTF-8; the trailing blank lines
			// keep successive prints into the same stream apart.
			string message = writer + "\n\n";
			var messageBytes = Encoding.UTF8.GetBytes(message);
			outStream.Write(messageBytes, 0, messageBytes.Length);
		}

		private static void InsertHeaderRow(CSVWriter writer, int instanceId, Guid guid)
		{
			var headerRow = writer.LastRowWrittenTo + 1;
			var instanceAndGuidLabel = $"Instance ID [{instanceId}] | Session GUID [{guid}]";

			writer[headerRow, 0] = instanceAndGuidLabel;
			writer[headerRow, 1] = "Start Time (ms)";
			writer[headerRow, 2] = "End Time (ms)";
			writer[headerRow, 3] = "Delta Time (End Time - Start Time)";
			writer[headerRow, 4] = "Time Spent in Thread/Section (Conservative)";
		}

		/// <summary>
		/// Print all the timer messages associated with the specified thread tag.
		/// </summary>
		/// <param name="database">The timer database.</param>
		/// <param name="writer">The CSV file.</param>
		/// <param name="threadName">The name of the thread to be printed.</param>
		/// <param name="tag">The tag of the thread.</param>
		/// <param name="headerRow">The row where the headers are to be printed.</param>
		/// <returns>
		/// The number of rows printed (including the header).
		/// </returns>
		private static int PrintMessageByThread(TokenTimerDatabase database, CSVWriter writer,
			string threadName, ThreadTag tag, int headerRow)
		{
			var messages = database.GetMessagesFromThreadTag(tag);

			if (!messages.Any())
			{
				return 0;
			}

			// The start and end times are taken from the first and last message, which assumes the
			// database returns messages in time order.
			long startTime = messages.First().Milliseconds;
			long endTime = messages.Last().Milliseconds;
			writer[headerRow, 0] = threadName;
			// Invariant culture keeps the numbers free of locale group separators that would break
			// CSV columns.
			writer[headerRow, 1] = startTime.ToString(CultureInfo.InvariantCulture);
			writer[headerRow, 2] = endTime.ToString(CultureInfo.InvariantCulture);
			writer[headerRow, 3] = (endTime - startTime).ToString(CultureInfo.InvariantCulture);

			var rowNumber = 0;
			foreach (TimerMessage message in messages)
			{
				int row = headerRow + rowNumber + 1;
				writer[row, 0] = message.Content;
				writer[row, 1] = message.Milliseconds.ToString(CultureInfo.InvariantCulture);
				rowNumber++;
			}

			// Add one for the section header row, matching the count in the documentation comment.
			return messages.Count + 1;
		}
	}
}
