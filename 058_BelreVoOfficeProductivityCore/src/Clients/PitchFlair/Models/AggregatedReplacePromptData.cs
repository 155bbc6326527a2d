using System.Collections.Generic;
using System.Linq;
using System.Text;
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
{
    public class AggregatedReplacePromptData
    {
        /// <summary>
        /// Original list of ShapeData objects. This field helps with debugging by
        /// displaying full shape data on-demand. It is NOT part of the JSON payload.
        /// </summary>
        private List<ShapeData> OriginalData { get; }

        /// <summary>
        /// List of ShapePromptData objects, which are passed as an array for the Data field in the JSON payload.
        /// </summary>
        public List<ShapePromptData> Data { get; }

        /// <summary>
        /// New content that we want to use in the replacement, e.g. white space or a replacement word/phrase.
        /// </summary>
        public string NewContent { get; }

        /// <summary>
        /// When set, this option tells whether the new content fits in with the original bounding box size carefully.
        /// </summary>
        public bool ShouldRestrictSize { get; }

        /// <summary>
        /// Initializes a new instance of the AggregatedReplacePromptData class.
        /// </summary>
        /// <param name="shapesData">List of ShapeData objects.</param>
        /// <param name="newContent">New content to replace the old content.</param>
        /// <param name="shouldRestrictSize">Whether to restrict the size of the new content.</param>
        public AggregatedReplacePromptData(List<ShapeData> shapesData, string newContent, bool shouldRestrictSize = false)
        {
            // OriginalData keeps the caller's list by reference, so later changes to that list
            // show up in FullShapeData but not in Data.
            this.OriginalData = shapesData;
            this.Data = new List<ShapePromptData>();
            // Each shape is projected once, here at construction; Data holds only the Id and Text
            // taken at this point.
            shapesData.ForEach(data => this.Data.Add(new ShapePromptData(data)));
            this.NewContent = newContent;
            this.ShouldRestrictSize = shouldRestrictSize;
        }

        /// <summary>
        /// Returns a stringified version of key Data fields, e.g. ID and Text.
        /// </summary>
        public string DisplayShapePromptData()
        {
            var builder = new StringBuilder();
            builder.AppendLine("[");
            // Items are joined with ",\n" inside brackets. For two shapes this gives "[", one line
            // with both objects joined by the separator, then "]", each line ending with a
            // newline.
            builder.AppendLine(string.Join(",\n", this.Data.Select<ShapePromptData, string>(JsonConvert.SerializeObject)));
            builder.AppendLine("]");
            return builder.ToString();
        }

        public string FullShapeData()
        {
            var builder = new StringBuilder();
            builder.AppendLine("[");
            // Each entry is the shape's raw Props dictionary, so keys beyond ID and Text also
            // appear here.
            builder.AppendLine(string.Join(",\n", OriginalData.Select(d => d.ToJson())));
            builder.AppendLine("]");
            return builder.ToString();
        }
    }
}
