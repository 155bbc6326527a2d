/*
 * Passes a small iCalendar feed through FeedParser, in which the event holds a nested VALARM. The
 * alarm's DESCRIPTION and DURATION must not replace the event's own values. The event therefore
 * keeps its summary, its description stays null, and its duration stays PT1H (60 minutes) rather
 * than the alarm's PT15M.
 */
using System.IO;
using System.Linq;
using System.Text;
using BelreVo.Chronos.Services.Sync;
using Xunit;

namespace BelreVo.Chronos.Services.Tests
{
    public class FeedParserTests
    {
        [Fact]
        public void AlarmLinesDoNotOverrideTheEventsFields()
        {
            const string feed = "BEGIN:VCALENDAR\nBEGIN:VEVENT\nUID:1\nSUMMARY:Earnings call\nDURATION:PT1H\n" +
                "BEGIN:VALARM\nDESCRIPTION:Reminder\nDURATION:PT15M\nEND:VALARM\nEND:VEVENT\nEND:VCALENDAR\n";
            var parser = new FeedParser();
            parser.Read(new StreamReader(new MemoryStream(Encoding.UTF8.GetBytes(feed))));

            var appointment = parser.Results.Single().Appointments.Single();
            Assert.Equal("Earnings call", appointment.Summary);
            Assert.Null(appointment.Description);
            Assert.Equal(60, appointment.Duration.Value.TotalMinutes);
        }
    }
}
