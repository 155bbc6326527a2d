// Stand-in for the chart engine's ActiveGraph control (a renderer, not rebuilt): a chart that holds
// its state as an XML document and draws nothing. Only the members that the parts call.
using System;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace BelreVo.Interop.FDSChart
{
    /// <summary>
    /// Flags of an object action; the callers pass none.
    /// </summary>
    [Flags]
    public enum ActionFlags
    {
    }

    [ComVisible(true), Guid("B7E41F20-6C3A-4D85-9E02-3F1A8C6D47B9"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface _DFDSChart
    {
        /// <summary>
        /// Runs a named action on an object of the chart; "GetXMLString" answers the chart's state
        /// as XML, any other action is refused.
        /// </summary>
        object ObjectAction(string Object, ActionFlags Flags, string Action, string Parameter);
    }

    [ComVisible(true), Guid("5A9C0E37-2B84-4F16-8D7A-C1E63F0B2D94"), ProgId("FDSChart.FDSChart"), ClassInterface(ClassInterfaceType.None)]
    public class FDSChart : _DFDSChart
    {
        public const string ChartNamespace = "http://xml.charting.example/chart";

        /// <summary>
        /// The chart's state: an empty chart until data is loaded into it.
        /// </summary>
        public XDocument State { get; set; } = new XDocument(new XElement(XName.Get("FDSChart", ChartNamespace)));

        public object ObjectAction(string Object, ActionFlags Flags, string Action, string Parameter)
        {
            if (string.Equals(Action, "GetXMLString", StringComparison.OrdinalIgnoreCase))
                return State.ToString(SaveOptions.DisableFormatting);
            throw new COMException("The chart stand-in does not run the action " + Action + ".", unchecked((int)0x80004001));
        }
    }
}
