using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// For any views other than standard or sorter (e.g. the notes view or master views), we still want to register that the selection has "changed"
    /// when we exit the view, so that ALVATEC returns from the notes slide to the last valid slide of the sorter. When we return to standard or sorter view, we will detect
    /// that the selection has changed by comparing against the null we registered while in the notes view.
    /// </summary>
    public class PowerPointOtherViewSelection : PowerPointSelectionInfoBase
    {
        private readonly Selection _selection;

        public PowerPointOtherViewSelection(PowerPointApplication pptApplication, Selection selection) : base(pptApplication)
        {
            _selection = selection;
        }

        public override Selection PowerPointSelection
        {
            get
            {
                return _selection;
            }
        }

        public override OfficeSelectionType Type
        {
            get
            {
                return OfficeSelectionType.PowerPointOther;
            }
        }

        public override object SelectedObject
        {
            get
            {
                return null;
            }
        }

        public override string Identifier
        {
            get
            {
                return "OtherView";
            }
        }

        /// <summary>
        /// Equal to any other-view value, so changes inside notes or master views raise no events;
        /// only entering or leaving those views does.
        /// </summary>
        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            return compareObject.Type == OfficeSelectionType.PowerPointOther;
        }
    }
}
