/*
 * Two preference choices, each member carrying display text in a Description attribute; the enums
 * are int-backed from zero, so an unset value is All or PoundNA, the members marked "(default)".
 */
namespace BelreVo.Utilities.Office.OfficePreferences
{
    public enum LabelsTypeEnum
    {
        [System.ComponentModel.Description("Show All (default)")]
        All,

        [System.ComponentModel.Description("Show None")]
        None,

        [System.ComponentModel.Description("Company Names Only")]
        CompanyNamesOnly,

        [System.ComponentModel.Description("Data Items Only")]
        DataItemsOnly
    }

    public enum NaTypeEnum
    {
        [System.ComponentModel.Description("#N/A (default)")]
        PoundNA,

        [System.ComponentModel.Description("Blank Cell")]
        Blank,

        /// <summary>
        /// The description here is the text 0, which differs from the member's own numeric value of
        /// 2.
        /// </summary>
        [System.ComponentModel.Description("0")]
        Zero
    }
}
