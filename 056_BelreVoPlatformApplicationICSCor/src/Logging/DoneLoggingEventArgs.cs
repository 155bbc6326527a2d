using System;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
   /// <summary>
   /// Arguments for event handlers when a <see cref="log4net.ILog"/> is requested to flush its pending contents.
   /// </summary>
   public class DoneLoggingEventArgs : EventArgs
   {
      /// <summary>
      /// When a <see cref="log4net.ILog"/> is requested to flush, pending logger events will actually be flushed if and
      /// only if this is set to true. If all handlers do not wish to flush during this event, this value will not be changed<br />
      /// By default, this value is false. If at least one handler wishes to log, then this value will be changed to true.<br />
      /// </summary>
      public bool ActuallyFlush { get; set; }
   }
}
