/*
 * Represents the case where PowerPoint reports no usable selection. It keeps the raw Selection it
 * was given, which may be null, and always reports the NoSelection type, no selected object and a
 * fixed identifier.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    public class PowerPointNoSelection : PowerPointSelectionInfoBase
    {
        private readonly Selection _selection;

        public PowerPointNoSelection(PowerPointApplication pptApplication, Selection selection) : base(pptApplication)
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
                return OfficeSelectionType.NoSelection;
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
                return "NullObject";
            }
        }

        /// <summary>
        /// The wrapped Selection is ignored, so any other info of NoSelection type matches and
        /// repeated empty polls raise no change event. compareObject must not be null.
        /// </summary>
        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            return compareObject.Type == OfficeSelectionType.NoSelection;
        }
    }
}
