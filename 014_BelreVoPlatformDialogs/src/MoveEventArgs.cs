/*
 * Event data that carries a window's new left and top position as doubles. Both values can be set
 * through the constructor or assigned afterwards.
 */
namespace BelreVo.Platform.Dialogs
{
    using System;

    internal class MoveEventArgs : EventArgs
    {
        public MoveEventArgs()
        {
        }

        public MoveEventArgs(double Left, double Top)
        {
            this.Left = Left;
            this.Top = Top;
        }

        public Double Left
        {
            get;
            set;
        }

        public Double Top
        {
            get;
            set;
        }
    }
}
