/*
 * Exercises the task pane helpers that turn VBA-style collections into lists, and the Office
 * object when no linking engine is present. A Visual Basic Collection and a CompatibleCollection
 * both convert in insertion order. The object list keeps nulls, while the string list drops them
 * and formats other values as text. In the cases tested, a Visual Basic Collection holding a
 * number, a plain array, or a null reference all give null from the conversions.
 */
using System;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.RalroMex;
using CompatibleCollection = DMUtilities.CompatibleCollection;
using Xunit;
using VB = Microsoft.VisualBasic;

namespace BelreVo.TaskPane.RalroMex.Tests
{
    public class RalroMexTests
    {
        [Fact]
        public void ACollectionOfLinksBecomesAListInItsOrder()
        {
            var links = new VB.Collection();
            links.Add("A1");
            links.Add(null);
            links.Add("B2");
            // The object list keeps the null at its position, so three items give three entries.
            // The string list drops the null and gives two.
            Assert.Equal(new object[] { "A1", null, "B2" }, Utilities.ConvertVbaCollectionToObjectList(links));
            Assert.Equal(new[] { "A1", "B2" }, Utilities.ConvertVbaCollectionToStringList(links));

            object first = "C3", second = 4;
            var vba = new CompatibleCollection();
            vba.Add(ref first);
            vba.Add(ref second);
            // Casting to object selects the untyped overload, which accepts a
            // CompatibleCollection. The int 4 stays an int in the object list and becomes "4" in
            // the string list.
            Assert.Equal(new object[] { "C3", 4 }, Utilities.ConvertVbaCollectionToObjectList((object)vba));
            Assert.Equal(new[] { "C3", "4" }, Utilities.ConvertVbaCollectionToStringList((object)vba));
        }

        [Fact]
        public void CollectionsOfAnotherKindOrWithOtherItemsGiveNull()
        {
            var mixed = new VB.Collection();
            mixed.Add("A1");
            mixed.Add(7);
            Assert.Null(Utilities.ConvertVbaCollectionToStringList(mixed));
            // With the number 7 present even the object list is null, unlike the
            // CompatibleCollection above, which converted the 4.
            Assert.Null(Utilities.ConvertVbaCollectionToObjectList((object)mixed));
            // A string array is not taken as a collection, even though every item is a string.
            Assert.Null(Utilities.ConvertVbaCollectionToStringList((object)new[] { "A1" }));
            Assert.Null(Utilities.ConvertVbaCollectionToObjectList((VB.Collection)null));
        }

        [Fact]
        public void WithoutTheLinkingEngineThereAreNoLinksAndNoPitchlyExport() => Sta.Run(() =>
        {
            // The whole body runs inside Sta.Run, so the Excel application object and the global
            // Office setup are created on a single-threaded apartment thread.
            Globals.InitializeOfficeApplication(new Microsoft.Office.Interop.Excel.ApplicationClass());
            var office = new DMCOMOffice();

            Assert.False(office.IsConnected());
            Assert.Null(office.DMXLinkExportLinkInfoFromWkb());
            // Building the view model needs the engine, so it throws here, while the export above
            // simply returns null.
            Assert.Throws<InvalidOperationException>(() => office.CreatePitchlyControlViewModel());
        });
    }
}
