/*
 * Error raised when toolbar assembly, property setting or alignment fails.
 */
using System;

namespace BelreVo.Platform.Browser.Toolbar
{
   public class ToolbarComponentException : Exception
   {
      public ToolbarComponentException()
      {

      }

      public ToolbarComponentException(string message) : base(message)
      {

      }

      public ToolbarComponentException(string message, Exception cause) : base(message, cause)
      {

      }
   }
}
