// Stand-in for the chart engine's Unicode control (WelleDorUnicode; a renderer, not rebuilt): the
// same control as BelreVo.Interop.WelleDor, created in the process. It keeps the chart's objects,
// their children and attributes, answers them as the chart's XML (GetXMLString, read back by
// SetXMLString), and draws nothing. Only the members that 064 calls.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

namespace BelreVo.Interop.WelleDorUnicode
{
    /// <summary>
    /// Kinds of chart objects; the callers pass them through.
    /// </summary>
    public enum ObjectType
    {
        FC_DATA = 1,
        FC_SERIES = 2,
        FC_PLOT = 4,
        FC_ANNOTATION = 9,
        // The kinds 080's chart view models name.
        FC_PAGE = 17,
        FC_LEGEND = 8,
        FC_ARRAY = 18,
    }

    public enum AddFlags
    {
        ADD_NO_FLAGS = 0,
        ADD_INT_DATA = 1,
        ADD_FLOAT_DATA = 2,
        ADD_DATE_DATA = 3,
        ADD_STRING_DATA = 4,
        ADD_TIME_DATA = 7,
        ADD_DATETIME_DATA = 8,
        // The data kinds 080's data presenters pass beside the engine's own.
        ADD_DIRECTIVE_DATA = 0x100,
        ADD_UTC_DATA = 0x200,
        ADD_BOOL_DATA = 0x400,
    }

    public enum ClearFlags
    {
        CLEAR_NO_FLAGS = 0,
    }

    public enum DeleteFlags
    {
        DELETE_NO_FLAGS = 0,
        DELETE_WITH_CHILD_FLAG = 1,
        DELETE_POINT_ONLY_FLAG = 2,
    }

    public enum GetFlags
    {
        GET_NO_FLAGS = 0,
        // The lookups 080 asks for, as bits.
        GET_ALL_ATTRS = 0x100,
        GET_USER_ATTRS = 0x200,
        GET_APP_ATTRS = 0x400,
        GET_TYPE_PAGE = 0x800,
        GET_TYPE_PLOT = 0x1000,
        GET_TYPE_LEGEND = 0x2000,
        GET_NO_VECTORS = 0x4000,
        GET_CHECK_CHART_AVAILABILITY = 0x8000,
        GET_BASE_ONLY_VALUE = 0x10000,
    }

    public enum ActionFlags
    {
        ACTION_NO_FLAGS = 0,
        None = 0,
        // The object actions 080 runs.
        ACTION_OBJECT_VALUES = 0x100,
        ACTION_OBJECT_APPEND = 0x200,
        ACTION_KEEP_SERIES = 0x400,
    }

    public enum SetFlags
    {
        SET_NO_FLAGS = 0,
        SET_APP_FLAGS = 1,
        SET_BATCH_FLAG = 3,
        SET_APPBATCH_FLAG = 4,
        SET_ROOT_FLAG = 5,
        SET_ROOT_BATCH_FLAG = 6,
        SET_PROPERTY_FLAG = 8,
        SET_PROP_BATCH_FLAG = 9,
        // The names 028's chart wrapper combines as bits; kept apart from the sequence above.
        None = 0,
        AppendValues = 0x100,
        RemoveValues = 0x200,
        AddOrAppend = 0x400,
        FullyQualified = 0x800,
        // The names 080's view models set attributes with, as bits.
        ArrayItem = 0x1000,
        UserAttribute = 0x2000,
        Silent = 0x4000,
        DestroyedOnClear = 0x8000,
        Recurse = 0x10000,
        Directive = 0x20000,
        NoChanges = 0x40000,
        Static = 0x80000,
        NoRedraw = 0x100000,
        PermanentOverwrite = 0x200000,
        DoesNotChangeWindow = 0x400000,
        DoNotUpdateSystemActiveChart = 0x800000,
        BaseOnlyValue = 0x1000000,
        // The name 072 sets a checkpoint's attributes with (templates and styles not applied again).
        sf_DoNotApplyTemplateAndStyles = 0x2000000,
    }

    /// <summary>
    /// How the control's "Print" action prints (080's quick print asks for no print dialog).
    /// </summary>
    public enum PrintType
    {
        INTERACTIVE = 0,
        NONINTERACTIVE = 1,
    }

    public enum ChildFlags
    {
        CHILD_NO_FLAGS = 0,
        None = 0,
        // The links 080's presenters make and break.
        CHILD_USER = 0x100,
        CHILD_DIRECTIVE = 0x200,
        CHILD_DISCONNECT_ONLY = 0x400,
    }

    /// <summary>
    /// The chart's calls; each returns nonzero on success.
    /// </summary>
    [Guid("4B7D2E90-1C63-4A58-9F0E-6D3A8B52C147")]
    public interface _DWelleDor
    {
        void ClearAll();
        void Refresh();
        sbyte AddObject(string Name, ObjectType ObType, AddFlags Flags, string Label, object Data);
        sbyte DeleteObject(string Name, DeleteFlags Flags);
        sbyte SetAttribute(string Object, SetFlags Flags, string Attribute, object Value);
        sbyte SetChild(string Parent, object Child, ChildFlags Flags);
        sbyte ClearObject(string Name, ClearFlags Flags);
        object GetAttribute(string Object, GetFlags Flags, string Attribute);
        object ObjectAction(string Object, ActionFlags Flags, string Action, object Args);
        sbyte UnsetChild(string Parent, object Child, ChildFlags Flags);
        sbyte SetNamedChild(string Parent, string Name, object Child, ChildFlags Flags);
        string Source { get; set; }
        sbyte UnsetNamedChild(string Parent, string Name, object Child, ChildFlags Flags);
        sbyte SetSubAttribute(string Object, SetFlags Flags, int Index, string Attribute, object Value);
        object GetSubAttribute(string Object, GetFlags Flags, int Index, string Attribute);
        void AboutBox();
    }

    public delegate void _DWelleDorEvents_ChartEventEventHandler(string EventName, int x, int y, object Data);
    public delegate void _DWelleDorEvents_ClickEventHandler();
    public delegate void _DWelleDorEvents_DblClickEventHandler();
    public delegate void _DWelleDorEvents_KeyDownEventHandler(ref short KeyCode, short Shift);
    public delegate void _DWelleDorEvents_KeyPressEventHandler(ref short KeyAscii);
    public delegate void _DWelleDorEvents_KeyUpEventHandler(ref short KeyCode, short Shift);
    public delegate void _DWelleDorEvents_MouseDownEventHandler(short Button, short Shift, int x, int y);
    public delegate void _DWelleDorEvents_MouseUpEventHandler(short Button, short Shift, int x, int y);

    public interface _DWelleDorEvents_Event
    {
        event _DWelleDorEvents_ChartEventEventHandler ChartEvent;
        event _DWelleDorEvents_ClickEventHandler Click;
        event _DWelleDorEvents_DblClickEventHandler DblClick;
        event _DWelleDorEvents_KeyDownEventHandler KeyDown;
        event _DWelleDorEvents_KeyPressEventHandler KeyPress;
        event _DWelleDorEvents_KeyUpEventHandler KeyUp;
        event _DWelleDorEvents_MouseDownEventHandler MouseDown;
        event _DWelleDorEvents_MouseUpEventHandler MouseUp;
    }

    /// <summary>
    /// The control: its calls and its events.
    /// </summary>
    public interface WelleDor : _DWelleDor, _DWelleDorEvents_Event
    {
    }

    /// <summary>
    /// A chart of named objects, each with a label, data, attributes and children. Nothing is
    /// drawn, so no event is raised.
    /// </summary>
    [ComVisible(true), Guid("8E2C5A71-D3F4-4B06-A9E1-7C5B0D2F3A68"), ClassInterface(ClassInterfaceType.None)]
    public class WelleDorClass : WelleDor
    {
        private class ChartObject
        {
            public ObjectType Type;
            public string Label;
            public object Data;
            public readonly Dictionary<string, object> Attributes = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            public readonly List<KeyValuePair<string, object>> Children = new List<KeyValuePair<string, object>>();
        }

        private readonly Dictionary<string, ChartObject> _objects = new Dictionary<string, ChartObject>(StringComparer.OrdinalIgnoreCase);
        private readonly ChartObject _root = new ChartObject();

        public event _DWelleDorEvents_ChartEventEventHandler ChartEvent;
        public event _DWelleDorEvents_ClickEventHandler Click;
        public event _DWelleDorEvents_DblClickEventHandler DblClick;
        public event _DWelleDorEvents_KeyDownEventHandler KeyDown;
        public event _DWelleDorEvents_KeyPressEventHandler KeyPress;
        public event _DWelleDorEvents_KeyUpEventHandler KeyUp;
        public event _DWelleDorEvents_MouseDownEventHandler MouseDown;
        public event _DWelleDorEvents_MouseUpEventHandler MouseUp;

        public string Source { get; set; } = string.Empty;

        public void ClearAll()
        {
            _objects.Clear();
            _root.Attributes.Clear();
            _root.Children.Clear();
        }

        public void Refresh()
        {
        }

        public void AboutBox()
        {
        }

        public sbyte AddObject(string Name, ObjectType ObType, AddFlags Flags, string Label, object Data)
        {
            if (string.IsNullOrEmpty(Name) || _objects.ContainsKey(Name))
                return 0;
            _objects[Name] = new ChartObject { Type = ObType, Label = Label, Data = Data };
            return 1;
        }

        /// <summary>
        /// Names is a comma-delimited list; every object named must exist.
        /// </summary>
        public sbyte DeleteObject(string Name, DeleteFlags Flags)
        {
            var names = Names(Name);
            if (names.Length == 0 || !names.All(_objects.ContainsKey))
                return 0;
            foreach (var name in names)
            {
                _objects.Remove(name);
                foreach (var parent in _objects.Values.Concat(new[] { _root }))
                    parent.Children.RemoveAll(c => string.Equals(c.Value as string, name, StringComparison.OrdinalIgnoreCase));
            }
            return 1;
        }

        public sbyte ClearObject(string Name, ClearFlags Flags)
        {
            var names = Names(Name);
            if (names.Length == 0 || !names.All(_objects.ContainsKey))
                return 0;
            foreach (var name in names)
                _objects[name].Data = null;
            return 1;
        }

        /// <summary>
        /// An empty attribute name sets a batch: Value holds "Name=Value" texts. RemoveValues alone
        /// removes the attributes named.
        /// </summary>
        public sbyte SetAttribute(string Object, SetFlags Flags, string Attribute, object Value)
        {
            var target = Find(Object);
            if (target == null)
                return 0;
            var pairs = string.IsNullOrEmpty(Attribute)
                ? (Value as IEnumerable<string> ?? Enumerable.Empty<string>()).Select(a => a.Split(new[] { '=' }, 2)).Where(a => a.Length == 2 && a[0].Trim().Length > 0)
                    .Select(a => new KeyValuePair<string, object>(a[0].Trim(), a[1].Trim())).ToList()
                : new List<KeyValuePair<string, object>> { new KeyValuePair<string, object>(Attribute, Value) };
            if (pairs.Count == 0)
                return 0;
            var remove = (Flags & SetFlags.RemoveValues) != 0 && (Flags & SetFlags.AppendValues) == 0;
            foreach (var pair in pairs)
            {
                if (remove)
                    target.Attributes.Remove(pair.Key);
                else
                    target.Attributes[pair.Key] = pair.Value;
            }
            return 1;
        }

        public object GetAttribute(string Object, GetFlags Flags, string Attribute)
        {
            var target = Find(Object);
            return target != null && Attribute != null && target.Attributes.TryGetValue(Attribute, out var value) ? value : null;
        }

        public sbyte SetSubAttribute(string Object, SetFlags Flags, int Index, string Attribute, object Value)
        {
            return SetAttribute(Object, Flags, Attribute + "[" + Index + "]", Value);
        }

        public object GetSubAttribute(string Object, GetFlags Flags, int Index, string Attribute)
        {
            return GetAttribute(Object, Flags, Attribute + "[" + Index + "]");
        }

        public sbyte SetChild(string Parent, object Child, ChildFlags Flags)
        {
            return SetNamedChild(Parent, null, Child, Flags);
        }

        public sbyte UnsetChild(string Parent, object Child, ChildFlags Flags)
        {
            return UnsetNamedChild(Parent, null, Child, Flags);
        }

        public sbyte SetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            var parent = Find(Parent);
            if (parent == null || Child == null)
                return 0;
            parent.Children.Add(new KeyValuePair<string, object>(Name, Child));
            return 1;
        }

        public sbyte UnsetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            var parent = Find(Parent);
            if (parent == null)
                return 0;
            return (sbyte)(parent.Children.RemoveAll(c => c.Key == Name && Equals(c.Value, Child)) > 0 ? 1 : 0);
        }

        /// <summary>
        /// "GetXMLString" answers the chart as the program reads it (FDSChart: the chart's
        /// attributes, its series, plots and data with their attributes, children and values);
        /// "SetXMLString" replaces the chart with the one given. The engine's other actions draw the
        /// chart or read files of its own format: the stand-in draws and reads nothing, and answers
        /// nothing.
        /// </summary>
        public object ObjectAction(string Object, ActionFlags Flags, string Action, object Args)
        {
            if (string.Equals(Action, "GetXMLString", StringComparison.OrdinalIgnoreCase))
                return GetXml().ToString(SaveOptions.DisableFormatting);
            if (string.Equals(Action, "SetXMLString", StringComparison.OrdinalIgnoreCase) && Args is string xml && xml.Length > 0)
                SetXml(XElement.Parse(xml));
            return null;
        }

        private static readonly XNamespace ChartNamespace = "http://xml.charts.example/chart";

        private static readonly Dictionary<ObjectType, string> ElementNames = new Dictionary<ObjectType, string>
        {
            [ObjectType.FC_SERIES] = "FDSSeries", [ObjectType.FC_PLOT] = "FDSPlot", [ObjectType.FC_DATA] = "FDSData", [ObjectType.FC_ARRAY] = "FDSData",
        };

        /// <summary>
        /// Series, plots and data, in the order the form has them; the kinds it has no element for
        /// (annotations, pages, legends) are left out.
        /// </summary>
        private XElement GetXml()
        {
            var chart = new XElement(ChartNamespace + "FDSChart", Attrs(_root));
            foreach (var element in new[] { "FDSSeries", "FDSPlot", "FDSData" })
                foreach (var named in _objects.Where(o => ElementNames.TryGetValue(o.Value.Type, out var name) && name == element))
                {
                    var xml = new XElement(ChartNamespace + element, new XAttribute("ID", named.Key), Attrs(named.Value),
                        new XElement(ChartNamespace + "FDSChildren", named.Value.Children.SelectMany(c => Values(c.Value)).Select(c => new XElement(ChartNamespace + "ChildId", c))));
                    if (element == "FDSData")
                        xml.Add(new XElement(ChartNamespace + "Data", Values(named.Value.Data).Select(v => new XElement(ChartNamespace + "DI", v))));
                    chart.Add(xml);
                }
            return chart;
        }

        private void SetXml(XElement chart)
        {
            ClearAll();
            ReadAttrs(chart, _root);
            foreach (var element in chart.Elements())
            {
                var type = ElementNames.FirstOrDefault(n => n.Value == element.Name.LocalName).Key;
                var id = (string)element.Attribute("ID");
                if (type == 0 || string.IsNullOrEmpty(id))
                    continue;
                var added = _objects[id] = new ChartObject { Type = type, Data = element.Descendants(ChartNamespace + "DI").Select(v => v.Value).ToArray() };
                ReadAttrs(element, added);
                added.Children.AddRange(element.Elements(ChartNamespace + "FDSChildren").Elements(ChartNamespace + "ChildId").Select(c => new KeyValuePair<string, object>(null, c.Value)));
            }
        }

        private static XElement Attrs(ChartObject chartObject)
        {
            return new XElement(ChartNamespace + "FDSAttributes",
                chartObject.Attributes.Select(a => new XElement(ChartNamespace + "Attr", a.Key + "=" + string.Join(",", Values(a.Value)))));
        }

        private static void ReadAttrs(XElement element, ChartObject chartObject)
        {
            foreach (var attr in element.Elements(ChartNamespace + "FDSAttributes").Elements(ChartNamespace + "Attr").Select(a => a.Value.Split(new[] { '=' }, 2)).Where(a => a.Length == 2))
                chartObject.Attributes[attr[0]] = attr[1];
        }

        /// <summary>
        /// A value as texts: a list gives one text an item.
        /// </summary>
        private static IEnumerable<string> Values(object value)
        {
            if (value == null)
                return Enumerable.Empty<string>();
            var list = value is string ? null : value as System.Collections.IEnumerable;
            return (list?.Cast<object>() ?? new[] { value }).Select(v => Convert.ToString(v, CultureInfo.InvariantCulture));
        }

        /// <summary>
        /// An empty name is the chart itself.
        /// </summary>
        private ChartObject Find(string name)
        {
            if (string.IsNullOrEmpty(name))
                return _root;
            return _objects.TryGetValue(name, out var found) ? found : null;
        }

        private static string[] Names(string list)
        {
            return (list ?? string.Empty).Split(',').Select(n => n.Trim()).Where(n => n.Length > 0).ToArray();
        }
    }
}
