using BelreVo.Interop.ZendeNia.Ax;
using ChartLib = BelreVo.Interop.ZendeNia.Ax;

using BelreVo.Interop.ZendeNia;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Windows.Forms.Integration;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// Wrapper class used for creating the AGChartUnicode ActiveX control and accessing
    /// its methods and properties.
    /// </summary>
    public class AGChartUnicode : IFDSChartWrapper
    {
        /// <summary>
        /// Instance of the chart ActiveX control from the FDSChartUnicode interop library. Its
        /// members mirror AGChart.
        /// </summary>
        private ChartLib.FDSChart chartObject;

        /// <summary>
        /// Constructor
        /// </summary>
        public AGChartUnicode()
        {
            // create the chart object
            chartObject = new ChartLib.FDSChart();
            

            // set up chart event handling
            chartObject.ChartEvent +=
                new ChartLib._DFDSChartEvents_ChartEventEventHandler(ChartEventHandler);
        }

        

        /// <summary>
        /// Sets the chart as the child control on the winforms host
        /// </summary>
        /// <param name="host">winforms host object</param>
        public void SetChartToHost(WindowsFormsHost host)
        {
            // The host shows this one control as its child.
            host.Child = chartObject;
        }

        /// <summary>
        /// Event handler for the ChartEvent method
        /// </summary>
        /// <param name="sender">The object the event originated from</param>
        /// <param name="e">Event Args</param>
        private void ChartEventHandler(object sender, _DFDSChartEvents_ChartEventEvent e)
        {
            // Only the event name is forwarded, with this wrapper as the sender.
            ChartHandler handler = ChartEvent;
            if (handler != null)
            {
                handler(this, new ChartObjectEventArgs(e.eventName));
            }
        }

        /// <summary>
        /// Public event that can be used to intercept the ChartEvent
        /// </summary>
        public event ChartHandler ChartEvent;

        /// <summary>
        /// Executes an action on the chart, i.e. style, delete, property get/set
        /// </summary>
        /// <param name="arguments">Argument list from the .jag file</param>
        /// <exception cref="System.ApplicationException">Thrown if args are missing</exception>
        /// <returns>Result of the chart action call</returns>
        public string ExecuteAction(object[] arguments)
        {
            // Expects exactly 7 entries. Only 3 (object name), 4 (action), 5 (parameter name) and
            // 6 (modifier) are read; 0 to 2 are ignored here.
            if (arguments.Length != 7)
            {
                throw new ApplicationException("Expected 7 arguments for Chart Object Action.  Found " + arguments.Length);
            }

            // object name
            string obj = (string)arguments[3];

            // action
            int action = Convert.ToInt32(arguments[4]);
            // Convert.ToInt32 accepts a boxed number or a numeric string; a non-numeric string
            // throws FormatException before the range check.
            ActionFlags actionF;
            // IsDefined accepts only values declared in ActionFlags, so a combination of flags
            // that has no declared member is rejected.
            if (Enum.IsDefined(typeof(ActionFlags), action))
            {
                actionF = (ActionFlags)action;
            }
            else
            {
                throw new ApplicationException("Unrecognized ActionFlag: " + action);
            }

            // parameter name
            string param = (string)arguments[5];

            // parameter modifier
            object modifier = arguments[6];

            // let chart do it's magic
            return chartObject.ObjectAction(obj, actionF, param, modifier) as string;
        }

        /// <summary>
        /// Refresh the chart object
        /// </summary>
        public void Refresh()
        {
            // Chart-wide commands go through ObjectAction with an empty object name and modifier
            // and the command name as the parameter.
            chartObject.ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "Refresh", "");
        }

        /// <summary>
        /// Returns the chart's xml representation as a string
        /// </summary>
        /// <returns>String representation of the chart xml</returns>
        public string GetXml()
        {
            // A null result from ObjectAction makes ToString throw NullReferenceException.
            return chartObject.ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "GetXMLString", "").ToString();
        }

        /// <summary>
        /// Sets the chart display based on a chart xml string
        /// </summary>
        /// <param name="xml">Chart xml to interpret as a string</param>
        public void SetXml(string xml)
        {
            chartObject.ObjectAction("", ActionFlags.ACTION_NO_FLAGS, "SetXMLString", xml);
        }

        /// <summary>
        /// Deletes the specified series off the chart
        /// </summary>
        /// <param name="seriesName">Series to delete</param>
        /// <returns>True if succeeded</returns>
        public bool DeleteSeries(string seriesName)
        {
            // KeepCaption is passed on every delete, and the control's success flag is returned
            // unchanged.
            return chartObject.DeleteObject(seriesName, DeleteFlags.DELETE_NO_FLAGS);
        }

        /// <summary>
        /// Clear out all elements on the chart
        /// </summary>
        public void ClearAll()
        {
            chartObject.ClearAll();
        }
    }
}
