/*
 * Holds one highlighted region with its color and page location, and asks its owning highlighting
 * manager for its position in the owner's selection list.
 */
using System.Windows;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;

namespace BelreVo.SDM.WPF.ViewModels
{
    public class TextSelection
    {
        public readonly BorderFillColor Color;
        public readonly PageRect Location;

        private int? _clientRectangleId;

        private readonly TextHighlightingManager _owner;
        private static readonly Thickness Padding = new Thickness(2);

        public TextSelection(TextHighlightingManager owner, BorderFillColor color, PageRect location, HighlightStyle style = HighlightStyle.Rectangle)
        {
            _owner = owner;
            Location = location;
            Color = color;
        }

        /// <summary>
        /// see the index in the _owner Selection List
        /// </summary>
        public int Index => _owner.GetSelectionIndex(this);

        /// <summary>
        /// Assigned when this is sent to the Client.
        /// </summary>
        public int ClientRectangleId
        {
            set => _clientRectangleId = value;
            // Until a client id has been assigned, this returns the current index, which the owner
            // recomputes on every read.
            get => _clientRectangleId ?? Index;
        }
    }
}
