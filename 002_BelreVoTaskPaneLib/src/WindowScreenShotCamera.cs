using System;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Takes a picture of a window as it shows: a WinForms control of this process draws itself,
    /// any other window is copied from the screen.
    /// </summary>
    public sealed class WindowScreenShotCamera : IDisposable
    {
        public Bitmap TakePicture(IntPtr windowHandle)
        {
            var control = Control.FromHandle(windowHandle);
            if (control != null)
            {
                var drawn = new Bitmap(Math.Max(1, control.Width), Math.Max(1, control.Height));
                control.DrawToBitmap(drawn, new Rectangle(Point.Empty, drawn.Size));
                return drawn;
            }

            var rect = WinApi.GetWindowRect(windowHandle);
            var shot = new Bitmap(Math.Max(1, rect.Width), Math.Max(1, rect.Height));
            using (var graphics = Graphics.FromImage(shot))
            {
                graphics.CopyFromScreen(rect.Left, rect.Top, 0, 0, shot.Size);
            }
            return shot;
        }

        public void Dispose()
        {
        }
    }
}
