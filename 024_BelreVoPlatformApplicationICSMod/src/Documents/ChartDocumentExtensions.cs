using System;
using System.Diagnostics.Contracts;
using System.Text;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    public static class ChartDocumentExtensions
    {
        public static string ToPrettyPrintedJson(this ChartDocument document)
        {
            // The document's Template is overwritten in place, so the caller's document keeps the
            // pretty printed XML afterwards.
            Contract.Requires(document != null);

            // Normalize XML in the template by encapsulating it in new lines and indenting it.
            document.Template = Environment.NewLine + TemplatizerUtils.PrettyPrintXml(document.Template) + Environment.NewLine;

            // The lines in the template string are delimited by '\r\n' characters. While serializing to
            // JSON this te string '\r\n' will be converted to '\\n', i.e. removing the original the '\r'
            // character and empoying an escape string for the C '\n' character. For native Windows
            // applications it reduces the human readability of the text using a common editor (i.e. VS or
            // Notepad). For native import of the text into ReachUI the string '\r\n' works better but we need
            // to convert the '\\n' back into '\r\n'.

            var jsonBilder = new StringBuilder(JsonConvert.SerializeObject(document, Formatting.Indented));
            // Turns the escaped CRLF pairs inside JSON strings back into real line breaks, so the
            // result is only readable text, not strictly valid JSON.
            jsonBilder.Replace("\\r\\n", Environment.NewLine);

            return jsonBilder.ToString();
        }

        public static bool HasEmptyPath(this ChartDocument document)
        {
            return document.DocumentInfo.HasEmptyPath();
        }
    }
}
