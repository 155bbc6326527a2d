/*
 * A button model whose content is an image Uri, adding a fixed size and padding. It passes no
 * default or cancel flags, so both stay false.
 */
using System;
using System.Windows;
using System.Windows.Input;

namespace BrataRex.DynamicControlBar
{
    public class ImageButtonDataModel : ButtonDataModel
    {
        public Size ButtonSize { get; }

        public Thickness ButtonPadding { get; }

        public ImageButtonDataModel(string name, Uri source, Size buttonSize, Thickness buttonPadding, ICommand command, string tooltip = "") : base(name, source, command, tooltip)
        {
            ButtonSize = buttonSize;
            ButtonPadding = buttonPadding;
        }
    }
}
