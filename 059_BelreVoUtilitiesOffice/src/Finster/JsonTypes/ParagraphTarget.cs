using System.Diagnostics.CodeAnalysis;

using Newtonsoft.Json;

using BelreVo.Utilities.Office.Finster.Interfaces;

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// Defines a paragraph within a text range for formatting purposes
    /// </summary>
    internal class ParagraphTarget
    {
        /// <summary>
        /// The type of the target
        /// </summary>
        public ParagraphOpTargetType Type { get; set; }
        /// <summary>
        /// These are the indices of the paragraphs addressed by Type.
        /// </summary>
        public int[] Indices { get; set; }
    }
}
