// Stand-in for the chart engine's ActiveGraph control (a renderer, not rebuilt) under its other
// name: the same chart as BelreVo.Interop.FDSChart.FDSChart, which holds its state as XML.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.ALVATECChart
{
    [ComVisible(true), Guid("F87657DF-CBED-4EC9-8D31-E358ED74ECE1"), ClassInterface(ClassInterfaceType.None)]
    public class ALVATECChart : FDSChart.FDSChart
    {
    }
}
