using static BelreVo.Platform.Application.ICS.General.Globals;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using ChartDocument = BelreVo.Platform.Application.ICS.Model.Documents.ChartDocument;

namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Contains the utility methods for the Templlator class in order to relieve some of the load that the Tempaltor
    ///  class carries.
    /// </summary>
    public class TemplatizerUtils
    {
        /// <summary>
        /// return true if given attribute belongs to ICS Annotation
        /// </summary>
        /// <param name="attr">string attribute to be verified</param>
        /// <returns>true if attr belongs to Annotation, false otherwise</returns>
        public static bool IsAnnotation(string attr)
        {
            if (string.IsNullOrEmpty(attr))
            {
                return false;
            }
            // The match is a case-sensitive substring test, so any id that contains "Annotation",
            // "News" or "Region", such as "MyRegion2", counts as an annotation.
            return attr.Contains("Annotation") || attr.Contains("News") || attr.Contains("Region");
        }

        /// <summary>
        /// Get template type and version from the given template file
        /// </summary>
        /// <param name="xml">Template XML</param>
        /// <param name="chartTemplateType">Chart Template Type</param>
        /// <param name="templateVersion">Template Version</param>
        public static void GetPreloadTemplateData(string xml, out General.ChartType chartTemplateType, out VersionInfo templateVersion)
        {
            var parsedTemplate = IcsParser.Instance.ParseTemplate(xml);
            chartTemplateType = parsedTemplate.ChartType;
            templateVersion = parsedTemplate.Version;
        }

        /// <summary>
        /// Read the template version from the given template document.
        /// </summary>
        /// <param name="document">Check for version of its Template.</param>
        /// <returns>The version from Template.</returns>
        public static VersionInfo? ReadTemplateVersion(ChartDocument document)
        {
            Contract.Requires(document != null);
            // Null is returned for a document without a template, so callers must handle a missing
            // version and must not treat it as version 0.
            if (string.IsNullOrEmpty(document.Template))
            {
                return null;
            }

            return IcsParser.Instance.ParseTemplate(document.Template).Version;
        }

        /// <summary>
        /// Set the common annotation values from the selected annotation to the ICS annotation.
        /// </summary>
        /// <param name="selAnnot">The selected annotation.</param>
        /// <param name="annot">The ICS annotation.</param>
        public static void SetCommonAnnotationValues(SelectedAnnotation selAnnot, Annotation annot)
        {
            annot.Filter = selAnnot.Filter;
            annot.FilterList = selAnnot.Filters.ToList();
            annot.CheckBoxes = selAnnot.Checks;
            annot.Text = selAnnot.Text;
            annot.AnnotColor = selAnnot.ColorAsInt;
            annot.TextColor = selAnnot.TextColorAsInt;
            annot.MarkerType = selAnnot.MarkerType;
            annot.Arguments = selAnnot.Arguments;
        }

        #region Private Helpers

        /// <summary>
        /// Creates xml writter settings for pretty-printing the xml with proper indentation.
        /// </summary>
        /// <returns>Xml writter settings for pretty-printing the xml with proper indentation.</returns>
        private static XmlWriterSettings CreatePrettyPrintXmlWritterSettings()
        {
            var xmlSettings = ICS_Templatizer<ChartTemplate, ICS_Chart>.CreateDefaultXmlWritterSettings();
            // Setup for xml indentation
            xmlSettings.Indent = true;
            // Each attribute is put on its own indented line, which makes templates easier to read
            // and compare line by line.
            xmlSettings.NewLineOnAttributes = true;
            return xmlSettings;
        }

        /// <summary>
        /// Pretty-prints the given XML Template.
        /// </summary>
        /// <param name="xml">Template XML</param>
        /// <returns>Pretty-printed template XML.</returns>
        public static string PrettyPrintXml(string xml)
        {
            // Pretty-print the xml so formatting looks correct.
            using (StringReader strReader = new StringReader(xml))
            using (XmlReader xmlReader = XmlReader.Create(strReader))
            {
                var prettyPrintXmlWritterSettings = CreatePrettyPrintXmlWritterSettings();

                StringBuilder stbTemplateString = new StringBuilder();
                using (XmlWriter strWriter = XmlWriter.Create(stbTemplateString, prettyPrintXmlWritterSettings))
                {
                    // WriteNode copies the whole document from the reader in one pass;
                    // defaultAttributes=true also writes out default attributes from any DTD.
                    strWriter.WriteNode(xmlReader, true);
                }

                return stbTemplateString.ToString();
            }
        }

        #endregion
    }
}
