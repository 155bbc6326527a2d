/*
 * Internal contract for a drawing tool whose points refer to dates: it gets and sets the data type
 * used for dates and maps names to date-time reference wrappers.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Documents;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    internal interface IDateTimeAwareTool
    {
        DataType GetDateDataType();

        void SetDateDataType(DataType dataType);

        Dictionary<string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping();
    }
}
