// Stand-in for the chart engine's ActiveGraph control (a renderer, not rebuilt): a chart that holds
// its state as an XML document (objects added, linked and deleted in it) and draws nothing. Only
// the members that the parts call.
using System;
using System.Linq;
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
            return ObjectAction(Object, WelleDor.ActionFlags.ACTION_NO_FLAGS, Action, (object)Parameter);
        }

        /// <summary>
        /// The control's actions as the sidebar calls them: "GetXMLString" answers the state,
        /// "SetXMLString" replaces it with the XML given, "Refresh" has nothing to draw; any other
        /// action is refused.
        /// </summary>
        public object ObjectAction(string Object, WelleDor.ActionFlags Flags, string Action, object Args)
        {
            if (string.Equals(Action, "GetXMLString", StringComparison.OrdinalIgnoreCase))
                return State.ToString(SaveOptions.DisableFormatting);
            if (string.Equals(Action, "SetXMLString", StringComparison.OrdinalIgnoreCase))
            {
                State = XDocument.Parse((string)Args);
                return null;
            }
            if (string.Equals(Action, "Refresh", StringComparison.OrdinalIgnoreCase))
                return null;
            throw new COMException("The chart stand-in does not run the action " + Action + ".", unchecked((int)0x80004001));
        }

        /// <summary>
        /// Adds a data (FDSData), series (FDSSeries) or layer (FDSLayer) element with the ID name;
        /// data carries its values as DI elements, a series its children's IDs.
        /// </summary>
        public int AddObject(string Name, WelleDor.ObjectType ObType, WelleDor.AddFlags Flags, string Label, object Data)
        {
            var ns = State.Root.Name.Namespace;
            string element;
            switch (ObType)
            {
                case WelleDor.ObjectType.FC_DATA: element = "FDSData"; break;
                case WelleDor.ObjectType.FC_SERIES: element = "FDSSeries"; break;
                case WelleDor.ObjectType.FC_LAYER: element = "FDSLayer"; break;
                default: throw new COMException("The chart stand-in does not add objects of type " + ObType + ".", unchecked((int)0x80004001));
            }
            var added = new XElement(ns + element, new XAttribute("ID", Name), new XAttribute("Label", Label ?? ""));
            var values = (Data as System.Collections.IEnumerable)?.Cast<object>().Select(v => v?.ToString() ?? "");
            if (values != null && !(Data is string))
                added.Add(ObType == WelleDor.ObjectType.FC_DATA
                    ? new XElement(ns + "Data", values.Select(v => new XElement(ns + "DI", v)))
                    : new XElement(ns + "Children", values.Select(v => new XElement(ns + "ChildId", v))));
            State.Root.Add(added);
            return 1;
        }

        /// <summary>
        /// Makes Child a child of the object Parent (a ChildId of its Children).
        /// </summary>
        public int SetChild(string Parent, object Child, WelleDor.ChildFlags Flags)
        {
            var ns = State.Root.Name.Namespace;
            var parent = Find(Parent);
            var children = parent.Element(ns + "Children");
            if (children == null)
                parent.Add(children = new XElement(ns + "Children"));
            children.Add(new XElement(ns + "ChildId", Child));
            return 1;
        }

        public int DeleteObject(string Name, WelleDor.DeleteFlags Flags)
        {
            Find(Name).Remove();
            return 1;
        }

        /// <summary>
        /// Removes every object of the chart.
        /// </summary>
        public void ClearAll()
        {
            State.Root.RemoveNodes();
        }

        /// <summary>
        /// Nothing to draw.
        /// </summary>
        public void Refresh()
        {
        }

        private XElement Find(string id)
        {
            var found = State.Root.Descendants().FirstOrDefault(e => (string)e.Attribute("ID") == id);
            if (found == null)
                throw new COMException("The chart has no object " + id + ".", unchecked((int)0x80070057));
            return found;
        }
    }
}
