using System;
using System.Xml.Serialization;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.WPF.Model.General
{
    /// <summary>
    /// PDF needed data structure to find individual data
    /// </summary>
    [XmlRoot("DRect", Namespace = "", IsNullable = false)]
    public struct SdmPdfRect
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SdmPdfRect"/> struct.
        /// </summary>
        /// <param name="boundingBox">The bounding box.</param>
        public SdmPdfRect(Rect boundingBox) : this()
        {
            // Each side goes into an int property, so fractional coordinates from the Rect cannot
            // be kept and the four sides are stored rather than a size.
            Top = boundingBox.Top;
            Left = boundingBox.Left;
            Right = boundingBox.Right;
            Bottom = boundingBox.Bottom;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SdmPdfRect" /> struct.
        /// This is uses a specific SDM patter of having t and r hold height and width information, while all positions are zero
        /// </summary>
        /// <param name="height">The height.</param>
        /// <param name="width">The width.</param>
        public SdmPdfRect(float height, float width) : this()
        {
            // Convert.ToInt32 rounds half to even, so a height of 841.5 becomes 842 and 842.5 also
            // becomes 842; Left and Bottom stay zero, so t carries the height and r the width.
            Top = Convert.ToInt32(height);
            Right = Convert.ToInt32(width);
        }

        /// <summary>
        /// Gets or sets the top.
        /// </summary>
        /// <value>
        /// The top.
        /// </value>
        [XmlAttribute("t")]
        public int Top { get; set; }

        /// <summary>
        /// Gets or sets the left.
        /// </summary>
        /// <value>
        /// The left.
        /// </value>
        [XmlAttribute("l")]
        public int Left { get; set; }

        /// <summary>
        /// Gets or sets the right.
        /// </summary>
        /// <value>
        /// The right.
        /// </value>
        [XmlAttribute("r")]
        public int Right { get; set; }

        /// <summary>
        /// Gets or sets the bottom.
        /// </summary>
        /// <value>
        /// The bottom.
        /// </value>
        [XmlAttribute("b")]
        public int Bottom { get; set; }
    }
}
