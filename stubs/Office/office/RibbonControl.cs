// Stands in for Office: the ribbon control that Office hands to an add-in's ribbon callbacks.
namespace Microsoft.Office.Core
{
    /// <summary>A ribbon control as a callback receives it: the control's id from the ribbon's XML.</summary>
    public class RibbonControlClass : IRibbonControl
    {
        public RibbonControlClass(string id)
        {
            Id = id;
        }

        public string Id { get; }
    }
}
