/*
 * Turns template or chart XML text into wrapper objects through one shared instance. ParseTemplate
 * deserializes a template element, using a handler that keeps a legacy Annots attribute on
 * variable elements, and then picks the ChartTemplate subclass from the element's chart type text.
 * ParseChart deserializes a chart element and wraps it in a ChartDocument. Both methods report
 * empty input, deserialization errors and a null result as FormatException, so callers need to
 * catch only that type.
 */
using System;
using System.Diagnostics.Contracts;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsParser
    {
        private static readonly object LockObject = new object();

        /// <summary>
        /// The field is volatile so that a thread seeing a non-null reference also sees a fully
        /// constructed instance.
        /// </summary>
        private static volatile IcsParser _instance;

        public static IcsParser Instance
        {
            get
            {
                // The outer test skips the lock once the instance exists. The inner test stops two
                // threads that both passed the outer test from each creating an instance.
                if (_instance == null)
                {
                    lock (LockObject)
                    {
                        if (_instance == null)
                        {
                            _instance = new IcsParser();
                        }
                    }
                }

                return IcsParser._instance;
            }
        }

        private IcsParser()
        {
        }

        public ChartTemplate ParseTemplate(string xml)
        {
            // Null and empty text both fail at once with FormatException.
            if (string.IsNullOrEmpty(xml))
            {
                throw new FormatException("Could not read template xml");
            }

            var serializer = SerializerFactory.GetSerializer(typeof(FdsChartTemplateElement));
            FdsChartTemplateElement chartTemplateElement;

            // Deserialize the ALVATEC format Chart XML
            try
            {
                // Add unknown attribute handler to handle legacy templates
                // that use the Annots attribute on all charts anchors.
                serializer.UnknownAttribute += xs_UnknownAttribute;

                // XmlResolver is set to null so no external DTDs or entities are fetched while
                // reading.
                using (var reader = new XmlTextReader(new StringReader(xml)) { XmlResolver = null })
                {
                    chartTemplateElement = serializer.Deserialize(reader) as FdsChartTemplateElement;
                }

                // The handler is detached after a successful read so handlers do not pile up if
                // the serializer is reused.
                serializer.UnknownAttribute -= xs_UnknownAttribute;
            }
            catch (Exception ex)
            {
                // Any failure, including malformed XML, is wrapped so the original error stays
                // available as InnerException.
                throw new FormatException("Could not deserialize template XML.", ex);
            }

            // Deserialize can return null, or an object of another type that the as cast turns
            // into null.
            if (chartTemplateElement == null)
            {
                throw new FormatException("Could not read template xml");
            }


            ChartTemplate chartTemplate = null;

            // Price, legacy intraday and historical charts all use PriceChartTemplate. The string
            // cast makes == compare text contents rather than object references.
            if ((string)chartTemplateElement.ChartType.Value == ChartType.PRICE.GetDescription()
                || (string)chartTemplateElement.ChartType.Value == ChartType.LEGACY_INTRADAY.GetDescription()
                || (string)chartTemplateElement.ChartType.Value == ChartType.HISTORICAL.GetDescription())
            {
                chartTemplate = new PriceChartTemplate(chartTemplateElement);
            }
            else if ((string)chartTemplateElement.ChartType.Value == ChartType.SPREAD.GetDescription())
            {
                chartTemplate = new SpreadChartTemplate(chartTemplateElement);
            }
            else if ((string) chartTemplateElement.ChartType.Value == ChartType.YIELD_CURVE.GetDescription())
            {
                chartTemplate = new YieldCurveChartTemplate(chartTemplateElement);
            }
            else
            {
                // Any other or unrecognised chart type still loads, as a plain ChartTemplate.
                chartTemplate = new ChartTemplate(chartTemplateElement);
            }

            return chartTemplate;
        }

        /// <summary>
        /// Attributes other than Annots, and Annots on other element types, are ignored, and
        /// deserialization continues.
        /// </summary>
        private static void xs_UnknownAttribute(object sender, XmlAttributeEventArgs e)
        {
            // check if the attribute is Annots and the object being deserialized is a variable e.g. <var .../>
            if (e.Attr.Name == "Annots" && e.ObjectBeingDeserialized is IcsVariableElement)
            {
                // save off the attribute value for later use
                ((IcsVariableElement)e.ObjectBeingDeserialized).Annots = e.Attr.Value;
            }
        }

        public ChartDocument ParseChart(string xml)
        {
            if (string.IsNullOrEmpty(xml))
            {
                throw new FormatException("Could not read chart xml");
            }

            var serializer = SerializerFactory.GetSerializer(typeof(FdsChartElement));
            FdsChartElement chart;

            // Deserialize the ALVATEC format Chart XML
            try
            {
                // Unlike ParseTemplate, this reads straight from a StringReader with no
                // unknown-attribute handler attached.
                using (var reader = new StringReader(xml))
                {
                    chart = serializer.Deserialize(reader) as FdsChartElement;
                }
            }
            catch (Exception ex)
            {
                throw new FormatException("Could not deserialize template XML.", ex);
            }

            if (chart == null)
            {
                throw new FormatException("Could not read chart xml");
            }

            return new ChartDocument(chart);
        }
    }
}
