/*
 * Holds one active field reported for a Word document. The constructor copies its format, formula,
 * guid, value and page position, and the properties return those values unchanged. Syntax rebuilds
 * the field's markup from the formula and the format. Equality works at two levels: IsSameAs needs
 * matching guid, syntax and value, while IsSameSelectedObject needs only the guid. Highlight and
 * UnHighlight do nothing.
 */
using System;

namespace BelreVo.Utilities.Office.Word
{
    using Word=Microsoft.Office.Interop.Word;
    /// <summary>
    /// Represents an address embedded on a SPAD with WordApplication.AfGetAddressInfo
    /// </summary>
    public class ActiveFieldSelection : IActiveFieldSelection ,IActiveObjectSelection
    {
        readonly string _name;
        readonly string _format;
        readonly string _formula;
        readonly string _guid;
        readonly string _value;
        readonly float _top;
        readonly float _left;

        public ActiveFieldSelection(string format, string formula, string guid, string value, float top, float left)
        {
            // Name is taken from the formula, because no separate name is passed in.
            _name = formula;
            _format = format;
            _formula = formula;
            _guid = guid;
            _value = value;
            _top = top;
            _left = left;
        }

        #region IActiveObjectSelection

        public string Name
        {
            get { return _name; }
        }

        public string Format
        {
            get { return _format; }
        }

        public string Formula
        {
            get { return _formula; }
        }

        public int Index
        {
            // Active fields have no index, so this is the constant -1.
            get { return -1; }
        }

        public string Guid
        {
            get { return _guid; }
        }

        public string Value
        {
            get { return _value; }
        }

        public float Top
        {
            get { return _top; }
        }

        public float Left
        {
            get { return _left; }
        }

        public string Syntax
        {
            get
            {
                // For example, Formula "A1" with Format "0.00" gives "<!A1 FORMAT:0.00!>", and
                // Formula "A1" with a blank or whitespace Format gives "<!A1!>".
                var syntax = $"<!{Formula}";

                if (!string.IsNullOrWhiteSpace(Format))
                    syntax += $" FORMAT:{Format}";

                syntax += "!>";
                return syntax;
            }
        }

        public void Highlight(System.Drawing.Color color)
        {
        }

        public void UnHighlight()
        {
        }

        public ActiveObjectSelectionType Type
        {
            get { return ActiveObjectSelectionType.WordActiveField; }
        }

        public bool IsSameAs(IActiveObjectSelection other)
        {
            if (other.Type != ActiveObjectSelectionType.WordActiveField)
                return false;

            var otherActiveField = other as ActiveFieldSelection;
            if (otherActiveField == null)
                return false;

            // Syntax is part of the comparison, so a changed format or formula on the same guid
            // counts as a different selection.
            return otherActiveField.Guid == Guid
                   && otherActiveField.Syntax == Syntax
                   && otherActiveField.Value == Value;

        }

        public bool IsSameSelectedObject(IActiveObjectSelection other)
        {
            var otherActiveField = other as ActiveFieldSelection;
            if (otherActiveField == null)
                return false;

            // Only the guid matters here, so a field whose value or format changed is still the
            // same selected object.
            return otherActiveField.Guid == Guid;
        }

        #endregion
    }
}
