/*
 * Wraps a Word application object and reports whether its active window is in print layout, the
 * only view for which the sidebar check returns true.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Word;
using BelreVo.Utilities.Office.Word;
using System;
using Microsoft.Office.Interop.Word;

namespace BelreVo.TaskPane.Lib.Word
{
  public class SidebarWordApplication : BelreVo.Utilities.Office.Word.WordApplication
  {
    public SidebarWordApplication(Microsoft.Office.Interop.Word.Application app) : base(app)
    {
    }

    public bool IsSidebarSupportedView
    {
      get
      {
        try
        {
          // Short-circuit evaluation means ActiveWindow is only read once the application is valid
          // and has an active window.
          if (AppIsValid() && HasActiveWindow && ActiveWindow.View.Type == WdViewType.wdPrintView)
            return true;

          return false;
        }
        catch (Exception e)
        {
          // Any exception while reading the view is logged, and the getter then falls through to
          // return false.
          TPLogger.Error("Unable to get Word ViewType: " + e, null);
        }

        return false;
      }
    }
  }
}
