/*
 * Runs the Office helpers against live PowerPoint, Word and Outlook instances. The PowerPoint
 * tests copy a shape with its text and tags, set a bullet's relative size, and find a shape by id
 * when the given slide id matches no slide. Word's checksum is compared across text changes. The
 * Outlook tests merge a synced description under the user's note, search nested folder names, and
 * hook an appointment's close or save so the handler hears of it and the action is held back.
 */
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Formatting;
using BelreVo.Utilities.Office.Word;
using DMInterfaces;
using Microsoft.Office.Core;
using System.Linq;
using Xunit;

namespace BelreVo.Utilities.Office.Tests
{
    using Outlook = Microsoft.Office.Interop.Outlook;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;
    using Word = Microsoft.Office.Interop.Word;

    public class OtherHelpersTests
    {
        [Fact]
        public void PowerPointShapeAdder_CopiesAShapeWithItsTextAndTagsOntoItsSlide()
        {
            var app = new PowerPoint.ApplicationClass();
            var slide = app.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            var shape = PowerPointShapeAdder.AddRectangleToSlide(slide, 10, 20, 100, 50);
            shape.TextFrame.TextRange.Text = "Revenue";
            shape.Tags.Add("SmartComponent", "chart");

            // The copy lands on the same slide, which then has two shapes; the copy has a new id
            // but keeps the original's text and tag.
            var copy = PowerPointShapeAdder.AddCopyOfShape(shape);

            Assert.Equal(2, slide.Shapes.Count);
            Assert.NotEqual(shape.Id, copy.Id);
            Assert.Equal("Revenue", copy.TextFrame.TextRange.Text);
            Assert.True(copy.HasTag("SmartComponent"));
            Assert.False(copy.HasTag("Other"));
        }

        [Fact]
        public void WordDocumentChecksum_ChangesWithTheDocumentsText()
        {
            var app = new Word.ApplicationClass();
            var document = app.Documents.Add();
            document.Content.Text = "First draft";
            string first = WordDocumentChecksum.Calc(document);

            document.Content.Text = "Second draft";

            // The checksum is 32 characters long, changes when the text changes, and is null for a
            // null document.
            Assert.Equal(32, first.Length);
            Assert.NotEqual(first, WordDocumentChecksum.Calc(document));
            Assert.Null(WordDocumentChecksum.Calc(null));

            // Texts that differ only in one accented letter still give different checksums.
            document.Content.Text = "Caf\u00e9";
            string accented = WordDocumentChecksum.Calc(document);
            document.Content.Text = "Caf\u00e8";
            Assert.NotEqual(accented, WordDocumentChecksum.Calc(document));
        }

        [Fact]
        public void OutlookAppointment_KeepsTheUsersNoteAboveTheSyncedDescriptionWithoutABlankLine()
        {
            var app = new Outlook.ApplicationClass();
            var item = (Outlook.AppointmentItem)app.CreateItem(Outlook.OlItemType.olAppointmentItem);
            // Seventy-two equals signs form the delimiter between the user's note and the synced
            // description.
            string delimiter = new string('=', 72);
            item.Body = "My note\r\n" + delimiter + "\r\nOld agenda";
            item.Save();
            var appointment = new OutlookAppointment(new OutlookObjKey("store", item.EntryID), item);

            // noteAdded comes back true for this body, which has a note above the delimiter. The
            // old agenda below the delimiter is replaced by the data's Description, and note,
            // delimiter and description are joined with Environment.NewLine and no blank line.
            Assert.True(appointment.PopulateFields(new AppointmentData(), out bool noteAdded));

            Assert.True(noteAdded);
            string line = System.Environment.NewLine;
            Assert.Equal("My note" + line + delimiter + line + "New agenda", item.Body);
        }

        /// <summary>
        /// Fixed values for PopulateFields: no categories, an empty location, no reminder and no
        /// extra properties, with ReminderInMinutes and BusyStatus left null.
        /// </summary>
        private class AppointmentData : IAppointmentData
        {
            public System.DateTime? StartTime => new System.DateTime(2026, 12, 17, 9, 0, 0);
            public System.TimeSpan? Duration => System.TimeSpan.FromHours(1);
            public System.Collections.Generic.IList<string> Categories => new string[0];
            public string UniqueId => "1";
            public string Summary => "Review";
            public string Description => "New agenda";
            public string Location => "";
            public bool SetReminder => false;
            public int? ReminderInMinutes { get; set; }
            public OutlookAppointmentBusyStatus? BusyStatus { get; set; }
            public System.Collections.Generic.IDictionary<string, string> Properties => null;
        }

        [Fact]
        public void OutlookApplication_FindsAFolderNameTakenAtAnyDepthWhateverItsCase()
        {
            Sta.Run(() =>
            {
                var app = new Outlook.ApplicationClass();
                var outlook = new OutlookApplication(app);
                var calendar = app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderCalendar);
                // Deals sits two levels below the calendar, so finding it as lowercase deals shows
                // that the search enters nested folders and ignores case. Calendar, the default
                // calendar folder's own name here, also counts as taken, while Holidays is
                // nowhere.
                calendar.Folders.Add("Team").Folders.Add("Deals");

                Assert.True(outlook.IsFolderNameTaken("deals", calendar));
                Assert.True(outlook.IsFolderNameTaken("Calendar", calendar));
                Assert.False(outlook.IsFolderNameTaken("Holidays", calendar));
            });
        }

        [Fact]
        public void OutlookAppointment_ReportsTheHookedCloseAndCancelsIt()
        {
            var app = new Outlook.ApplicationClass();
            var item = (Outlook.AppointmentItem)app.CreateItem(Outlook.OlItemType.olAppointmentItem);
            item.Subject = "Review";
            item.Save();
            // Displaying the item opens an inspector, so Inspectors.Count shows afterwards whether
            // the close went through.
            item.Display();
            var appointment = new OutlookAppointment(new OutlookObjKey("store", item.EntryID), item);
            var reported = OutlookAppointmentEventType.Unknown;
            var cancellable = false;
            appointment.ChangeHandler += (sender, args) =>
            {
                reported = args.EventType;
                cancellable = args.CanBeCancelled;
            };

            appointment.HookEvents(OutlookAppointmentEventType.Close);
            // The handler is told the Close can be cancelled, and the inspector still being open
            // afterwards shows the close was held back.
            item.Close(Outlook.OlInspectorClose.olDiscard);

            Assert.Equal(OutlookAppointmentEventType.Close, reported);
            Assert.True(cancellable);
            Assert.Equal(1, app.Inspectors.Count);
        }

        [Fact]
        public void OutlookAppointment_ReportsTheUsersHookedSaveAndCancelsIt()
        {
            var app = new Outlook.ApplicationClass();
            var item = (Outlook.AppointmentItem)app.CreateItem(Outlook.OlItemType.olAppointmentItem);
            var appointment = new OutlookAppointment(new OutlookObjKey("store", item.EntryID), item);
            OutlookAppointmentEventArgs reported = null;
            appointment.ChangeHandler += (sender, args) => reported = args;

            appointment.HookEvents(OutlookAppointmentEventType.Write);
            // The Write hook fires on Save; item.Saved staying false shows the save did not go
            // through.
            item.Save();

            Assert.Equal(OutlookAppointmentEventType.Write, reported.EventType);
            Assert.True(reported.CanBeCancelled);
            Assert.False(item.Saved);
        }

        [Fact]
        public void OutlookAppointment_LetsAnUnhookedCloseThrough()
        {
            var app = new Outlook.ApplicationClass();
            var item = (Outlook.AppointmentItem)app.CreateItem(Outlook.OlItemType.olAppointmentItem);
            item.Save();
            item.Display();
            var appointment = new OutlookAppointment(new OutlookObjKey("store", item.EntryID), item);
            var reported = false;
            appointment.ChangeHandler += (sender, args) => reported = true;

            // Only Delete is hooked, so closing raises nothing and the inspector count drops to
            // zero.
            appointment.HookEvents(OutlookAppointmentEventType.Delete);
            item.Close(Outlook.OlInspectorClose.olDiscard);

            Assert.False(reported);
            Assert.Equal(0, app.Inspectors.Count);
        }

        [Fact]
        public void UndoHandler_AnswersTheProductItSubscribedUnder()
        {
            // The handler reports OfficeUndo as its product name.
            IRedoUndoHandler handler = new UndoConnector.UndoHandler();

            Assert.Equal("OfficeUndo", handler.DMProductName);
        }

        [Fact]
        public void BulletFormat_TakesItsSizeAsAPercentageOfTheText()
        {
            var app = new PowerPoint.ApplicationClass();
            var slide = app.Presentations.Add().Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            var shape = PowerPointShapeAdder.AddRectangleToSlide(slide, 10, 20, 100, 50);
            shape.TextFrame.TextRange.Text = "Point";

            // A Size of 150 becomes a RelativeSize of 1.5, the size divided by 100.
            new BulletFormat { Type = "ppBulletUnnumbered", Size = 150 }.Apply(shape);

            Assert.Equal(1.5f, shape.TextFrame.TextRange.ParagraphFormat.Bullet.RelativeSize);
        }

        [Fact]
        public void PowerPointShapeSelector_SearchesTheWholePresentationForAnUnknownSlide()
        {
            var app = new PowerPoint.ApplicationClass();
            var presentation = app.Presentations.Add();
            var slide = presentation.Slides.Add(1, PowerPoint.PpSlideLayout.ppLayoutBlank);
            var shape = PowerPointShapeAdder.AddRectangleToSlide(slide, 10, 20, 100, 50);

            // The only slide's id plus 100 matches no slide, yet with the last argument true the
            // shape is still found.
            var found = new PowerPointShapeSelector().GetShapeByID(presentation, shape.Id, slide.SlideID + 100, true);

            Assert.Equal(shape.Id, found.Id);
        }
    }
}
