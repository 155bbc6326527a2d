// Stands in for Office's ribbon: it shows the add-in's customUI as a list, and calls the add-in's
// callbacks by the names the XML gives, as Office does.
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Microsoft.Office.Core;

namespace OfficeHost
{
    internal sealed class Ribbon
    {
        private readonly object _addin;
        private readonly XElement _customUI;
        private readonly TextWriter _output;

        public Ribbon(object addin, string customUI, TextWriter output)
        {
            _addin = addin;
            _output = output;
            if (string.IsNullOrEmpty(customUI))
            {
                return;
            }
            _customUI = XElement.Parse(customUI);
            var ribbon = new RibbonUIClass();
            ribbon.ControlInvalidated += id => _output.WriteLine("ribbon: " + id + " invalidated");
            var onLoad = (string)_customUI.Attribute("onLoad");
            if (onLoad != null)
            {
                Call(onLoad, ribbon);
            }
        }

        private XElement[] Controls =>
            _customUI?.Descendants().Where(e => e.Attribute("id") != null).ToArray() ?? new XElement[0];

        public void List()
        {
            _output.WriteLine(_customUI == null ? "Ribbon: none (the add-in gave no ribbon for this user)" : "Ribbon:");
            foreach (var control in Controls)
            {
                _output.WriteLine("  " + control.Name.LocalName + " " + (string)control.Attribute("id") + " \"" + Label(control) + "\"" +
                                  (control.Attribute("onAction") != null ? " (command)" : ""));
            }
        }

        /// <summary>
        /// Clicks the ribbon command of that id; false when the ribbon has none.
        /// </summary>
        public bool Click(string id)
        {
            var control = Controls.FirstOrDefault(c => (string)c.Attribute("id") == id && c.Attribute("onAction") != null);
            if (control == null)
            {
                return false;
            }
            Call((string)control.Attribute("onAction"), Control(control));
            _output.WriteLine(id + ": clicked");
            return true;
        }

        private string Label(XElement control)
        {
            var getLabel = (string)control.Attribute("getLabel");
            return getLabel != null ? (string)Call(getLabel, Control(control)) : (string)control.Attribute("label") ?? "";
        }

        private static IRibbonControl Control(XElement control) =>
            new RibbonControlClass((string)control.Attribute("id"), (string)control.Attribute("tag"));

        /// <summary>
        /// Calls the add-in's callback of that name with the control or ribbon, and the defaults of
        /// any further parameters.
        /// </summary>
        private object Call(string callback, object argument)
        {
            var method = _addin.GetType().GetMethod(callback, BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
            var arguments = method.GetParameters()
                .Select((parameter, i) => i == 0 ? argument : parameter.ParameterType.IsValueType ? Activator.CreateInstance(parameter.ParameterType) : null)
                .ToArray();
            return method.Invoke(_addin, arguments);
        }
    }
}
