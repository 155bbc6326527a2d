using System;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Drawing Tool Activation Event Arguments
    /// </summary>
    public class DrawingToolActivationEventArgs : EventArgs
    {
        /// <summary>
        /// Gets the tool.
        /// </summary>
        public DrawingTools Tool { get; private set; }

        /// <summary>
        /// Gets a value indicating whether the tool is a single use tool.
        /// </summary>
        public bool IsActive { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="DrawingToolActivationEventArgs"/> class
        /// </summary>
        /// <param name="tool">The active drawing tool</param>
        /// <param name="isActive">A value indicating whether the tool is a single use tool</param>
        public DrawingToolActivationEventArgs(DrawingTools tool, bool isActive)
        {
            Tool = tool;
            // IsActive is stored as given; the flag is read-only once the args are created.
            IsActive = isActive;
        }
    }
}
