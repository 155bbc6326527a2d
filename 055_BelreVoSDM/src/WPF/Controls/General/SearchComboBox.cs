/*
 * A HintComboBox subtype that adds no behaviour of its own.
 */
namespace BelreVo.SDM.WPF.Controls.General
{
    public class SearchComboBox : HintComboBox
    {
        public SearchComboBox()
        {
        }
    }
}
