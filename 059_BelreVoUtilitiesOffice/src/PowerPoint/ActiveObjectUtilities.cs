using System;
using System.IO;
using System.Xml;
using BelreVo.Interop.FDSChart;


namespace BelreVo.Utilities.Office.PowerPoint
{
    public static class ActiveObjectUtilities
    {
        /// <summary>
        /// Does graph have a loaded DM XMLTemplate or Text on canvas
        /// </summary>
        public static bool IsActiveGraphLoaded(ActiveGraphSelection activeGraph)
        {
            try
            {
                // Shapes whose OLE object is not a chart are treated as loaded.
                if (activeGraph.AGShape.OLEFormat.Object is FDSChart activeGraphObject)
                {
                    // The chart reports its whole state as one XML string, read here into a
                    // document.
                    var sGraphXML = (string)activeGraphObject.ObjectAction("", 0, "GetXMLString", "");

                    var xml = new XmlDocument();
                    xml.Load(new StringReader(sGraphXML));
                    var nsmgr = new XmlNamespaceManager(xml.NameTable);
                    nsmgr.AddNamespace("fdsch", "http://xml.charting.example/chart");
                    var fdsChartData = xml.DocumentElement;

                    // Graph XML is empty, which means FDSChart didn't load the AG at all
                    if (fdsChartData == null) return true;

                    // Add extra check in case XS parse did not include the header, without it, the node searches will fail.
                    if (xml.FirstChild.NodeType != XmlNodeType.XmlDeclaration)
                    {
                        var encoding = xml.CreateXmlDeclaration("1.0", null, null);
                        encoding.Encoding = "UTF-8";
                        xml.InsertBefore(encoding, fdsChartData);
                    }

                    // Does graph have a loaded DM XMLTemplate or Text on canvas
                    var loadedNode =
                        fdsChartData.SelectSingleNode("//fdsch:FDSData[contains(@ID,'XMLTemplate')]/fdsch:Data/fdsch:DI", nsmgr);

                    // No DI node under a data block whose ID contains XMLTemplate means the chart
                    // has no loaded template.
                    if (loadedNode == null) return false;
                }
                return true;
            }
            catch (Exception)
            {
                // Any failure counts as loaded, so errors never block a selection.
                return true;
            }
        }
    }
}
