// Stands in for Office: the ribbon control that Office hands to an add-in's ribbon callbacks.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    public partial interface IRibbonControl
    {
        /// <summary>The control's tag attribute in the ribbon's XML, empty when it has none.</summary>
        [DispId(3)]
        string Tag { get; }
    }

    /// <summary>A ribbon control as a callback receives it: the control's id and tag from the ribbon's XML.</summary>
    public class RibbonControlClass : IRibbonControl
    {
        public RibbonControlClass(string id, string tag = "")
        {
            Id = id;
            Tag = tag ?? "";
        }

        public string Id { get; }

        public string Tag { get; }
    }
}
