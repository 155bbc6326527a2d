using BelreVo.TaskPane.Lib;
using static BelreVo.TaskPane.Lib.Excel.FdsXlInterface;
using BelreVo.TaskPane.Panes.Troubleshooting;
using BelreVo.TaskPane.Panes.Troubleshooting.ViewModel;
using BelreVo.Utilities.Atlas;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace BelreVo.TaskPane.Panes.Troubleshooting.ViewModel
{
    /// <summary>
    /// Renders a TreeLogViewModel tree as nested DIV/Span HTML. Node descriptions and messages
    /// are HTML-encoded before they are inserted.
    /// </summary>
    public class TreeLogToHTMLViewModel
    {
        #region Constants

        private const string HTMLHeader = "<!DOCTYPE HTML PUBLIC \"-//W3C//DTD HTML 4.01//EN\" " +
            "\"http://www.w3.org/TR/html4/strict.dtd\">" +
            "<HTML>" +
            "<HEAD>" +
            "<style type=\"text/css\">" +
            "body {color:black;font-family:Calibri, Helvetica, Arial, sans-serif;font-size:14px;}\n" +
            "div {margin-left:16px;}\n" +
            "span.levelZero {font-size:20px;font-weight: normal}\n" +
            "span.levelOne {font-size:18px;font-weight: normal; margin-top: 10px}\n" +
            "span.levelTwo {font-size:14px;font-weight: bold;}\n" +
            "span.levelThree {font-size:14px;font-weight: normal;}\n" +

            "span.Error {color: #C0504D;font-weight: bold;}\n" +
            "span.StatValue {color: #4F81BD;font-weight: bold;}\n" +
            "span.Greatest {font-weight: bold;}" +

            "</style><title>BelreVo Help Tab Log</title>" +
            "</HEAD>" +
            "<BODY>";
        

        private const string HTMLFooter = "</BODY></HTML>";

        #endregion

        // Opens a save file dialog, and calls WriteHTML in the event that a file name was chosen
        public static void Save(TreeLogViewModel node)
        {
            SaveFileDialog saveFileDialog = new SaveFileDialog {
                Filter = "Hypertext Markup Language (HTML)|*.html",
                Title = "Save an log as HTML File"
            };
            saveFileDialog.ShowDialog();
            // If the dialog is cancelled, FileName stays empty and nothing is written.
            if (saveFileDialog.FileName != "") {

                //Write the HTML log.
                WriteHTML(node, saveFileDialog.FileName);
            }
        }

        // Takes a TreeLogViewModel and writes to file an HTML document of its contents.
        private static void WriteHTML(TreeLogViewModel node, string filename)
        {
            // Initialize main string builder with header information.
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.Append(HTMLHeader);
            // The title date uses the current culture's short date format.
            stringBuilder.AppendFormat("<DIV><Span class=\"levelZero\">{0} BelreVo Help Tab Log</Span></DIV>", DateTime.Now.ToShortDateString());

            foreach (TreeLogViewModel child in node.Children)
            {
                ConvertNode(child, ref stringBuilder, 0);
            }
            
            stringBuilder.Append(HTMLFooter);

            //Convert stringbuilder to a string.
            string fileText = stringBuilder.ToString();

            
            File.WriteAllText(filename, fileText);
        }

        private static void ConvertNode(TreeLogViewModel node, ref StringBuilder stringBuilder, int depth)
        {

            stringBuilder.Append("<DIV>");

            //Append this nodes information.
            stringBuilder.Append(FormatMessage(node, depth));

            //Check if the children were the result of triple sort or double sort, and arrange them properly before resurively calling on them.
            if (node.HasChildren)
            {
                List<TreeLogViewModel> list = new List<TreeLogViewModel>();
                //Check if the node's children are from a successful sort. If all available measurements and aggregates were able to be added then add them to the list in a sorted order.
                if (node.HasMeasurements && node.Measurements.Count + node.Aggregates.Count == node.Children.Count)
                {
                    //Convert the measurements collection into an array, then sort the array
                    TreeLogViewModel[] measurements = node.Measurements.ToArray();
                    if (measurements.Count() != 0)
                    {
                        // Only the first measurement's unit is checked, on the assumption that all
                        // siblings share the same unit.
                        if (measurements[0].Units != Constants.MeasureUnits.TimeSpan)
                        {
                            //Sort the array where the Units are not == TimeSpan
                            Array.Sort(measurements, CompareMeasurements);
                        }
                    }

                    list.AddRange(measurements);
                    list.AddRange(node.Aggregates);
                }
                else
                {
                    list.AddRange(node.Children.Cast<TreeLogViewModel>());
                }

                //Recursively call ConvertNode on each child, then close the division.
                foreach (TreeLogViewModel child in list)
                {
                    ConvertNode(child, ref stringBuilder, depth + 1);
                }
            }

            //Close this node with a </DIV>, closing out any children.
            stringBuilder.Append("</DIV>");
        }

        /// <summary>
        /// Sorts ascending by Value, then by Description. Values must be IComparable and of the
        /// same runtime type, since comparing an int with a double throws ArgumentException.
        /// </summary>
        private static int CompareMeasurements(TreeLogViewModel a, TreeLogViewModel b)
        {
            IComparable testA = (IComparable)a.Value;
            object testB = b.Value;
            int result = 0;
            result = testA.CompareTo(testB);
            if (result == 0)
            {
                result = a.Description.CompareTo(b.Description);
            }
            return result;
        }
      
        private static string FormatMessage(TreeLogViewModel node, int depth)
        {
            //Depending on the depth of the node, format the contents of the division tag
            string  result;
            switch (depth)
            {
                case 0:
                    result = "<br><Span class=\"levelOne\">";
                    break;

                case 1:
                    result = "<Span class=\"levelTwo\">";
                    break;

                case 2:
                    result = "<Span class=\"levelThree\">";
                    break;

                // any other depth would result in an aggregated message which should use the same formatting as a measurement field.
                default:
                    result = "<Span class=\"levelThree\">";
                    break;
            }
            


            if (node.IsMeasurement && node.Value != null)
            {
                //Append the measurement description and its value
                result += System.Net.WebUtility.HtmlEncode(node.Description);
                result += ": <Span class=\"StatValue\"> ";

                //Append the value and its unit of measurements.
                result = FormatStatisticValue(node, result);

                result += "</Span>";
            }
            else
            {
                result += System.Net.WebUtility.HtmlEncode(node.Message);
            }
            //Close out the span class.
            result += "</Span>";

            //Give the term ERROR: a different text styling.
            if(result.Contains("ERROR:"))
                result = result.Replace("ERROR:", "<Span class=\"Error\">ERROR:</Span>");
  

            return result;
        }

        private static string FormatStatisticValue(TreeLogViewModel node, string html)
        {
            //Add the MB Suffix if needed.
            if(node.Units == Constants.MeasureUnits.MBs)
            {
                //Append the value, with decimal, rounding, and ending suffix.
                html += string.Format("{0:0.00} MB", (double)node.Value);
            }else if(node.Units == Constants.MeasureUnits.TimeSpan)
            {
                //Parse as a timespan and add the time suffix.
                html += Shared.TimeSpanToString((TimeSpan)node.Value);              
            }else
            {
                //Just append the field as is.
                html += node.Value.ToString();
            }

            return html;
        }


    }
}
