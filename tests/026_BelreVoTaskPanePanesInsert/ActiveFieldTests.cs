using System;
using System.Threading.Tasks;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using Xunit;

namespace BelreVo.TaskPane.Panes.Insert.Tests
{
    /// <summary>
    /// An active field read back by the insert pane: its references come from the process's
    /// reference manager, which asks the director for the Office application, so the add-in (018)
    /// is connected to PowerPoint, as Office connects it, for the whole class.
    /// </summary>
    public class ActiveFieldTests
    {
        static ActiveFieldTests()
        {
            var addin = new BelreVo.Interop.CoiAddin.OfficeAddinClass();
            Array custom = new object[0];
            addin.OnConnection(new Microsoft.Office.Interop.PowerPoint.Application(), Extensibility.ext_ConnectMode.ext_cm_Startup, addin, ref custom);
            ReferenceManager.GetSingleton().AddReference("PERIOD", "<$PERIOD$>");
        }

        [Fact]
        public void AReferenceWhoseValueHoldsItsOwnTokenIsReplacedOnce()
        {
            var read = Task.Run(() => new ActiveFieldOutputFormula("<!IBM^=P_PRICE(<$period$>) b r!>"));
            Assert.True(read.Wait(TimeSpan.FromSeconds(10)), "the field was still being read");

            Assert.True(read.Result.IsValid);
            Assert.Equal("P_PRICE(<$PERIOD$>)", read.Result.Fql);
            Assert.Equal(OutputFormula.NaValueType.Blank, read.Result.NaValue);
            Assert.Equal(OutputFormula.OrientationType.Row, read.Result.Orientation);
        }
    }
}
