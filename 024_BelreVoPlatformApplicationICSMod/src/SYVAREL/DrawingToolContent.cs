/*
 * Holds one drawing tool's fixed type together with a string-keyed attribute dictionary that
 * starts empty and can be filled or replaced later.
 */
using System.Collections.Generic;

using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL
{
    public class DrawingToolContent
    {
        public readonly DrawingTools ToolType;

        public Dictionary<string, string> Attributes;

        public DrawingToolContent(DrawingTools tool)
        {
            ToolType = tool;
            this.Attributes = new Dictionary<string, string>();
        }
    }
}
