// Stands in for Office (PowerPoint): how a connector joins two shapes. The stand-in makes no connectors, so nothing implements it; a shape that is no connector refuses it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("D5D5B19E-5D8A-46B2-A24B-1F2DA6B58788")]
    public interface ConnectorFormat
    {
        MsoTriState BeginConnected { get; }
        Shape BeginConnectedShape { get; }
        int BeginConnectionSite { get; }
        MsoTriState EndConnected { get; }
        Shape EndConnectedShape { get; }
        int EndConnectionSite { get; }
        MsoConnectorType Type { get; set; }
    }
}
