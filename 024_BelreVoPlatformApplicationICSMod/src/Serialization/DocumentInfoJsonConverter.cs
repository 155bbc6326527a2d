/*
 * Creates a DocumentInfo from JSON according to FormatVersion. Version 1 reads a GUI file path,
 * versions above DocumentInfo.FormatVersion are refused, and any other version gets an empty file
 * path.
 */
using System;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Serialization
{
    public class DocumentInfoJsonConverter : JsonCreationConverter<DocumentInfo>
    {
        private static DocumentInfoJsonConverter _instance = new DocumentInfoJsonConverter();

        public static DocumentInfoJsonConverter Instance => _instance;

        protected override DocumentInfo Create(Type objectType, JObject jObject)
        {
            // A missing or non-numeric FormatVersion makes this cast throw.
            int formatVersion = (int)jObject["FormatVersion"];
            if (1 == formatVersion)
            {
                return CreateFromVersion1(jObject);
            }
            if (formatVersion > DocumentInfo.FormatVersion)
            {
                throw new NotSupportedException("Version is not supported yet.");
            }
            return new DocumentInfo(FilePathInfo.Empty);
        }

        private DocumentInfo CreateFromVersion1(JObject jObject)
        {
            string guiFilePath = (string) jObject["GuiFilePath"];
            FilePathInfo filePathInfo = FilePathInfo.Empty;
            // The returned success flag is ignored, so a path that fails to parse still yields a
            // DocumentInfo holding whatever value the helper writes to the out parameter.
            GuiPath.TryParseFilePathInfo(guiFilePath, ".ICS_CHART", out filePathInfo);
            return new DocumentInfo(filePathInfo);
        }
    }
}
