// Stand-in for the maker's PDF writer (a COM server). The document and its pages arrive as JSON:
// CreateDocument {"PageSize":{"Width","Height"},"OutputFilePath"}, AddPage {"Body":[{"Bounds":
// {"Left","Top","Width","Height"},"Payload":base64}],"Headings":[{"Bounds":{"X","Y","Width",
// "Height"},"Text","FontInfo"}]}, sizes in device-independent units (1/96 inch). CloseDocument
// writes a PDF: one page per AddPage, each heading's text at its place (Helvetica, 12 pt), each
// body block as a framed box (the pictures themselves are not drawn). Errors are COMExceptions
// with the writer's codes: bad JSON E_INVALID_PARAM, a call out of order E_INVALID_OBJECT.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.IcsPdfExportLib
{
    public interface IIcsPdfExport
    {
        void CreateDocument(string documentJson);
        void AddPage(string pageJson);
        void CloseDocument();
    }

    public class IcsPdfExportClass : IIcsPdfExport
    {
        public const int ErrorInvalidParam = unchecked((int)0x80040200);
        public const int ErrorNotSupported = unchecked((int)0x80040201);
        public const int ErrorInvalidObject = unchecked((int)0x80040202);

        private string _path;
        private double _width, _height;
        private readonly List<string> _pageContents = new List<string>();

        public void CreateDocument(string documentJson)
        {
            var doc = Parse(documentJson);
            _path = (string)doc["OutputFilePath"];
            _width = Points(doc["PageSize"]?["Width"]);
            _height = Points(doc["PageSize"]?["Height"]);
            if (string.IsNullOrEmpty(_path) || _width <= 0 || _height <= 0)
                throw new COMException("The document needs an output path and a page size.", ErrorInvalidParam);
            _pageContents.Clear();
        }

        public void AddPage(string pageJson)
        {
            if (_path == null)
                throw new COMException("No document was created.", ErrorInvalidObject);
            var page = Parse(pageJson);
            var content = new StringBuilder();
            foreach (var block in page["Body"] as JArray ?? new JArray())
            {
                var b = block["Bounds"];
                content.AppendFormat(CultureInfo.InvariantCulture, "0.5 G {0:0.##} {1:0.##} {2:0.##} {3:0.##} re S\n",
                    Points(b?["Left"]), _height - Points(b?["Top"]) - Points(b?["Height"]), Points(b?["Width"]), Points(b?["Height"]));
            }
            foreach (var heading in page["Headings"] as JArray ?? new JArray())
            {
                var b = heading["Bounds"];
                content.AppendFormat(CultureInfo.InvariantCulture, "BT /F1 12 Tf {0:0.##} {1:0.##} Td ({2}) Tj ET\n",
                    Points(b?["X"]), _height - Points(b?["Y"]) - 12, Escape((string)heading["Text"] ?? string.Empty));
            }
            _pageContents.Add(content.ToString());
        }

        public void CloseDocument()
        {
            if (_path == null)
                throw new COMException("No document was created.", ErrorInvalidObject);
            // Objects: 1 catalog, 2 page tree, 3 font, then a page and its content per page.
            var objects = new List<string>
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                null,
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            };
            var kids = new StringBuilder();
            foreach (var content in _pageContents)
            {
                int pageId = objects.Count + 1;
                kids.Append(pageId).Append(" 0 R ");
                objects.Add(string.Format(CultureInfo.InvariantCulture,
                    "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /Font << /F1 3 0 R >> >> /Contents {2} 0 R >>",
                    _width, _height, pageId + 1));
                objects.Add(string.Format("<< /Length {0} >>\nstream\n{1}endstream", Encoding.ASCII.GetByteCount(content), content));
            }
            objects[1] = string.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>", kids.ToString().TrimEnd(), _pageContents.Count);

            using (var stream = new MemoryStream())
            {
                var offsets = new List<long>();
                Write(stream, "%PDF-1.4\n");
                for (int i = 0; i < objects.Count; i++)
                {
                    offsets.Add(stream.Position);
                    Write(stream, string.Format("{0} 0 obj\n{1}\nendobj\n", i + 1, objects[i]));
                }
                long xref = stream.Position;
                var table = new StringBuilder();
                table.AppendFormat("xref\n0 {0}\n0000000000 65535 f \n", objects.Count + 1);
                foreach (var offset in offsets)
                    table.AppendFormat("{0:0000000000} 00000 n \n", offset);
                table.AppendFormat("trailer\n<< /Size {0} /Root 1 0 R >>\nstartxref\n{1}\n%%EOF\n", objects.Count + 1, xref);
                Write(stream, table.ToString());
                File.WriteAllBytes(_path, stream.ToArray());
            }
            _path = null;
            _pageContents.Clear();
        }

        private static JObject Parse(string json)
        {
            try
            {
                return JObject.Parse(json ?? string.Empty);
            }
            catch (Newtonsoft.Json.JsonException ex)
            {
                throw new COMException(ex.Message, ErrorInvalidParam);
            }
        }

        /// <summary>Device-independent units (1/96 inch) to PDF points (1/72 inch).</summary>
        private static double Points(JToken value)
        {
            return value == null || value.Type == JTokenType.Null ? 0 : (double)value * 72.0 / 96.0;
        }

        /// <summary>PDF string literal: backslash, parentheses escaped; characters outside Latin-1 as '?'.</summary>
        private static string Escape(string text)
        {
            var sb = new StringBuilder();
            foreach (char c in text)
            {
                if (c == '\\' || c == '(' || c == ')') sb.Append('\\').Append(c);
                else if (c < ' ') sb.Append(' ');
                else if (c > 'ÿ') sb.Append('?');
                else sb.Append(c);
            }
            return sb.ToString();
        }

        private static void Write(Stream stream, string text)
        {
            var bytes = Encoding.GetEncoding("ISO-8859-1").GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }
    }
}
