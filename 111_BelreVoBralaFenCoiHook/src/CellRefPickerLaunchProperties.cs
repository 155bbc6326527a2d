/*
 * An immutable pair of caret position and formula text, used by the view model to reopen typeahead
 * after a pick.
 */
using System.Drawing;

public class CellRefPickerLaunchProperties
{
    public Point CaretPosition { get; }
    public string AlvatecFormula { get; }

    public CellRefPickerLaunchProperties(Point caretPosition, string alvatecFormula)
    {
        CaretPosition = caretPosition; 
        AlvatecFormula = alvatecFormula;
    }
}
