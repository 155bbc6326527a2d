/*
 * Translates WPF keyboard and mouse event data into the unsigned flag words and pixel positions
 * passed to the windowless control. Each flag is a separate bit, so several conditions combine by
 * OR.
 */
using System;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.WelleDor
{
    internal static class EventArgExtension
    {
        public static uint GetFlags(this KeyEventArgs e)
        {
            uint flags = 0;

            if (e.Key == Key.System)
            {
                flags |= 8192;
            }

            if (e.IsToggled)
            {
                flags |= 32768;
            }

            return flags;
        }

        public static uint GetFlags(this MouseEventArgs e)
        {
            // Modifier bits come first and button bits are ORed on top, so the left button with
            // Shift held gives 4 | 1 = 5.
            uint flags = GetFlagsNoButtons(e);

            if (e.LeftButton == MouseButtonState.Pressed)
                flags |= 1;

            if (e.RightButton == MouseButtonState.Pressed)
                flags |= 2;

            if (e.MiddleButton == MouseButtonState.Pressed)
                flags |= 16;

            return flags;
        }

        public static uint GetFlagsNoButtons(this MouseEventArgs e)
        {
            uint flags = 0;

            // Reads the live keyboard state rather than the event, and either the left or the
            // right key sets the same bit.
            if (Keyboard.IsKeyDown(Key.LeftShift) || Keyboard.IsKeyDown(Key.RightShift))
                flags |= 4;

            if (Keyboard.IsKeyDown(Key.LeftCtrl) || Keyboard.IsKeyDown(Key.RightCtrl))
                flags |= 8;

            return flags;
        }

        public static Point GetPositionDPI(this MouseEventArgs e, IInputElement element, Tuple<double, double> scale)
        {
            // The element-relative position is multiplied per axis, so (10, 20) with scale (1.5,
            // 2) becomes (15, 40).
            var result = e.GetPosition(element);
            result.X *= scale.Item1;
            result.Y *= scale.Item2;
            return result;
        }

        public static bool IsHandled(this Key key)
        {
            switch (key)
            {
                case Key.Left:
                case Key.Right:
                case Key.Up:
                case Key.Down:
                    return true;
            }

            return false;
        }
    }
}
