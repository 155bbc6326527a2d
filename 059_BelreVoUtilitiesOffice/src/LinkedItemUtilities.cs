/*
 * Maps a LinkedItemCategory to its localized display name from the resource strings.
 */
using System;

namespace BelreVo.Utilities.Office
{
    public static class LinkedItemUtilities
    {
        public static String GetDescriptiveTypeName(LinkedItemCategory type)
        {
            try
            {
                // ExcelChart and ExcelChart07 map to the same string. Any category not listed
                // falls out of the switch to LinkedUnknown.
                switch (type)
                {
                    case LinkedItemCategory.Picture:
                        return Properties.Resources.LinkedPicture;
                    case LinkedItemCategory.ExcelChart:
                    case LinkedItemCategory.ExcelChart07:
                        return Properties.Resources.LinkedExcelChart;
                    case LinkedItemCategory.ExcelSheet:
                        return Properties.Resources.LinkedExcelSheet;
                    case LinkedItemCategory.MsGraphChart:
                        return Properties.Resources.LinkedMsGraph;
                    case LinkedItemCategory.TextLink:
                        return Properties.Resources.LinkedTextLink;
                    case LinkedItemCategory.WordTable:
                        return Properties.Resources.LinkedWordTable;
                    case LinkedItemCategory.Invalid:
                        return Properties.Resources.LinkedInvalid;
                    case LinkedItemCategory.PowerPointTable:
                        return Properties.Resources.LinkedPowerPointTable;
                }
            }
            catch (Exception ex)
            {
                // An exception while reading a resource string is logged rather than thrown, and
                // the caller still gets the LinkedUnknown text.
                OfficeLogger.Error(ex);
            }
            return Properties.Resources.LinkedUnknown;
        }
    }
}
