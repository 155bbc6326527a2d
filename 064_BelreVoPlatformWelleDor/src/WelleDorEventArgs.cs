/*
 * Carries the name, X and Y coordinates and data of a chart event as routed event arguments. The
 * values are fixed at construction, and only code in this assembly can create an instance.
 */
using System.Windows;

namespace BelreVo.Platform.WelleDor
{
    public class WelleDorEventArgs : RoutedEventArgs
    {
        internal WelleDorEventArgs(object source, RoutedEvent evt, string EventName, int X, int Y, object Data)
            : base(evt, source)
        {
            this.EventName = EventName;
            this.X = X;
            this.Y = Y;
            this.Data = Data;
        }

        public string EventName { get; private set; }
        public int X { get; private set; }
        public int Y { get; private set; }
        public object Data { get; private set; }
    }
}
