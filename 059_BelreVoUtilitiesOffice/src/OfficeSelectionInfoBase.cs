/*
 * Describes an Office selection by its kind, its owning application and the raw selected object.
 * The base equality compares Type only, and ToString shows the type plus the Identifier when one
 * is set. Two concrete kinds follow: no selection, and an uncategorised selection that wraps
 * whatever object it is given.
 */
namespace BelreVo.Utilities.Office
{
    public abstract class OfficeSelectionInfoBase
    {
        public abstract OfficeSelectionType Type { get; }
        public abstract OfficeSelectionApplication Application { get; }
        public abstract object SelectedObject { get; }

        public virtual string Identifier { get { return string.Empty; } }

        /// <summary>
        /// Only Type is compared, so two Other selections over different objects count as the same;
        /// a subclass that needs a finer test must override this.
        /// </summary>
        public virtual bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            return compareObject != null && Type == compareObject.Type;
        }

        public override string ToString()
        {
            var ret = Type.ToString();
            // With the default empty Identifier the result is just the type name, such as
            // "NoSelection"; otherwise it is the type name, a colon and the identifier.
            if (!string.IsNullOrEmpty(Identifier))
            {
                ret += ": " + Identifier;
            }

            return ret;
        }
    }

    public class OfficeSelectionInfoNoSelection : OfficeSelectionInfoBase
    {
        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.NoSelection; }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Agnostic; }
        }

        public override object SelectedObject
        {
            get { return null; }
        }

        public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
        {
            // Matches any selection that reports NoSelection, whatever its concrete class.
            return compareObject != null && compareObject.Type == OfficeSelectionType.NoSelection;
        }
    }

    public class OfficeSelectionInfoOther : OfficeSelectionInfoBase
    {
        private readonly object _selection;

        public OfficeSelectionInfoOther(object selection)
        {
            // The selection is stored as given, including null, and SelectedObject returns it
            // unchanged.
            _selection = selection;
        }

        public override OfficeSelectionType Type
        {
            get { return OfficeSelectionType.Other; }
        }

        public override OfficeSelectionApplication Application
        {
            get { return OfficeSelectionApplication.Agnostic; }
        }

        public override object SelectedObject
        {
            get { return _selection; }
        }
    }
}
