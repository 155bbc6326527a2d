/*
 * Declares the four event-handler delegate types used for export notifications: the whole export
 * completing, a single page completing, a single chart completing, and progress changing. Each
 * takes a sender and its own event-args type.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.DrawStyles;
using Newtonsoft.Json;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public delegate void ExportCompletedHandler(object sender, ExportCompletedEventArgs e);
    public delegate void ExportPageCompletedHandler(object sender, ExportPageCompletedEventArgs e);
    public delegate void ExportChartCompletedHandler(object sender, ExportChartCompletedEventArgs e);
    public delegate void ExportProgressChangedHandler(object sender, ExportProgressChangedEventArgs e);
}
