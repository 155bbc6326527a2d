/*
 * Captures the browser selection state at a click: whether the target is a link or a script link,
 * whether text is selected, whether the click was inside a text box, and the link's target.
 */
using System.Windows.Forms;
using EvtaTra.Extensions;
 using SDMUtilities.Utilities;

 namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// Collecting all parameters that specify the current selection state. This includes the HtmlElement that's been clicked on
    /// and whether text is selected
    /// </summary>
    public struct HtmlSelectionStateParameters
    {
        public bool IsSelectionHyperLink;
        public bool IsSelectionJavaScript;
        public bool IsAnyTextSelected;
        public bool IsClickedInsideTextBox;
        public string SelectedHyperLink;
        
        /// <summary>
        /// The call to this() zero-initializes every field before assignment, which is how a struct
        /// constructor chains to the default one.
        /// </summary>
        public HtmlSelectionStateParameters(bool isSelectionHyperLink, bool isSelectionJavaScript, bool isAnyTextSelected, bool isClickedInsideTextBox, string selectedHyperLink) : this()
        {
            IsSelectionHyperLink = isSelectionHyperLink;
            IsSelectionJavaScript = isSelectionJavaScript;
            IsAnyTextSelected = isAnyTextSelected;
            IsClickedInsideTextBox = isClickedInsideTextBox;
            SelectedHyperLink = selectedHyperLink;
        }

        /// <summary>
        /// Each flag comes from extension methods on the clicked element; only the text-selection
        /// flag is supplied by the caller.
        /// </summary>
        public HtmlSelectionStateParameters(HtmlElement selectedElement, bool isAnyTextRangeSelected) : this(
            selectedElement.IsHyperLinkClicked(),
            selectedElement.IsJavascriptLinkClicked(),
            isAnyTextRangeSelected,
            selectedElement.IsClickedInsideTextBox(),
            selectedElement.GetSelectedHyperLink())
        {
        }
    }
}
