using System.Linq;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Represents a particular IdW dialog that can be open from the Chart.
    /// </summary>
    public enum IDWidgetDialogType
    {
        // do not change the order of this enum or subsequent values!
        IdentifierLookup = 0,
        /// <summary>
        /// The values are fixed explicitly so that stored integers keep mapping to the same dialog.
        /// </summary>
        UniverseBuilderEquity = 1,
        UniverseBuilderDebt = 2,
        COMPOSEquity = 3,
        COMPOSDebt = 4
    }
}
