/*
 * Turns the text of a workstation chart file into the string fields of an XML-serializable service
 * response. ApplyWorkstationFileResponse takes the only entry of the response map and passes its
 * value to ApplyWorkstationFileResponseImpl. That method first tries to read the text as a
 * ChartDocument in JSON and copies its template, drawing tools, chart type, feature collection,
 * document info and format version. If parsing throws, the whole text is kept as template XML and
 * the other fields get default values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.OnlineFileSystem
{
    [Serializable]
    [XmlRoot]
    public class FetchTemplateResponse : IcsServiceResponse, IWorkstationFileServiceResponse
    {
        #region Template XML

        [XmlElement]
        public string TemplateXml { get; set; }

        #endregion

        #region Drawing Tools Json

        [XmlElement]
        public string DrawingJson { get; set; }

        #endregion 

        #region ChartType

        [XmlElement]
        public string ChartType { get; set; }

        #endregion

        #region Owner

        [XmlElement]
        public string Owner { get; set; }

        #endregion

        #region LastWriteTimeUtc

        /// <summary>
        /// Kept as text in the "u" universal sortable pattern (yyyy-MM-dd HH:mm:ssZ), in both the
        /// parsed and the fallback path.
        /// </summary>
        [XmlElement]
        public string LastWriteTimeUtc { get; set; }

        #endregion

        #region Description

        [XmlElement]
        public string Description { get; set; }
        #endregion

        #region ChartingFeatureCollection

        [XmlElement]
        public string ChartingFeatureCollection { get; set; }

        #endregion

        #region FormatVersion

        /// <summary>
        /// Copied from the parsed document, or set to 1 when the content could not be parsed as a
        /// ChartDocument.
        /// </summary>
        [XmlElement]
        public int FormatVersion { get; set; }

        #endregion

        private bool ApplyWorkstationFileResponseImpl(string workstationFileContent)
        {
            // Null or empty content returns false and leaves every property as it was.
            if (string.IsNullOrEmpty(workstationFileContent))
            {
                return false;
            }

            try
            {
                var document = ChartDocument.FromJson(workstationFileContent);
                TemplateXml = document.Template;
                DrawingJson = document.DrawingTools;
                ChartType = document.ChartType.GetDescription();
                ChartingFeatureCollection = document.FeatureCollection.ToJson();
                Owner = document.DocumentInfo.Owner;
                LastWriteTimeUtc = document.DocumentInfo.LastWriteTimeUtc.ToString("u");
                Description = document.DocumentInfo.Description;
                FormatVersion = document.FormatVersion;
            }
            catch
            {
                // Any exception from parsing or copying lands here; the raw text becomes the
                // template, chart type becomes HISTORICAL, and the write time becomes the current
                // UTC time.
                TemplateXml = workstationFileContent;
                DrawingJson = string.Empty;
                ChartType = BelreVo.Platform.Application.ICS.General.ChartType.HISTORICAL.GetDescription();
                ChartingFeatureCollection = string.Empty;
                Owner = string.Empty;
                LastWriteTimeUtc = DateTime.UtcNow.ToString("u");
                Description = string.Empty;
                FormatVersion = 1;
            }
            return true;
        }

        #region IWorkstationFileServiceResponse
        public bool ApplyWorkstationFileResponse(IDictionary<string, string> responses)
        {
            // Single throws unless the map holds exactly one entry; the key is not used.
            var response = responses.Single();
            return ApplyWorkstationFileResponseImpl(response.Value);
        }
        #endregion
    }
}
