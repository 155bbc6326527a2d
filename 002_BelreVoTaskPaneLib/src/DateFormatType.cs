/*
 * Names five date layouts, valued 0 to 4 in the order declared.
 */
namespace BelreVo.TaskPane.Lib
{
    public enum DateFormatType { MMDDYYYY, MMDDYYYY_NEW, MDYYYY, DDMMYYYY, DMYYYY };
}
