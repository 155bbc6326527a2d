/*
 * Enums for the batching dialog: its two modes, the header and footer choices with their labels as
 * Description attributes, and whether a setting targets a title or a header/footer.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Application.BatchingDialog
{
    public enum BatchingDialogMode
    {
        Batchinig,
        BatchOptions
    }

    public enum BatchingHeaderFooterOptions
    {
        [Description("--Blank--")]
        Blank,
        [Description("Page Number")]
        PageNumber,
        [Description("Date")]
        Date,
        [Description("Source: BelreVo")]
        Source
    }

    internal enum TitleOrHeaderFooter
    {
        Title,
        HeaderFooter
    }
}
