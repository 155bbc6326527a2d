/*
 * Two selection descriptions for Excel. NoSelection reports a null selected object and counts as
 * the same as any other info whose Type is NoSelection. Other only wraps the raw selection object
 * that Excel returned. Both constructors are internal, so instances come only from this assembly.
 */
namespace BelreVo.Utilities.Office.Excel
{
    public class ExcelSelectionInfoNoSelection : ExcelSelectionInfoBase
    {
        internal ExcelSelectionInfoNoSelection()
        {
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.NoSelection; }
        }

        public override object SelectedObject
        {
            get { return null; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            // Only Type is compared, so any two no-selection infos match; a null compareObject
            // throws NullReferenceException.
            return compareObject.Type == OfficeSelectionType.NoSelection;
        }
    }

    public class ExcelSelectionInfoOther : ExcelSelectionInfoBase
    {
        /// <summary>
        /// Excel does not event specify selection info.  
        /// This class will simply hold the selected object.
        /// </summary>
        internal ExcelSelectionInfoOther(object selection)
        {
            _selection = selection;
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.Other; }
        }

        public override object SelectedObject
        {
            get { return _selection; }
        }

        private readonly object _selection;
    }
}
