/*
 * Builds two WPF cursors from embedded resource bytes on first read and caches each in a static
 * field, so later reads return the same Cursor instance.
 */
namespace BelreVo.TaskPane.Lib
{
  using System;
  using System.IO;
  using System.Windows.Input;

  public static class CustomCursors
  {
    private static Cursor _handCursor;
    private static Cursor _foldedHandCursor;

    public static Cursor HandCursor
    {
      get
      {
        try
        {
          if (_handCursor == null)
          {
            _handCursor = new Cursor(new MemoryStream(Properties.CursorResources.HandCursor));
          }   
        }
        catch (Exception ex)
        {
          // When construction throws, the error is logged and null is returned; the field stays
          // null, so the next read tries again.
          TPLogger.Error(ex);
        }

        return _handCursor;
      }
    }

    public static Cursor FoldedHandCursor
    {
      get
      {
        try
        {
          if (_foldedHandCursor == null)
          {
            _foldedHandCursor = new Cursor(new MemoryStream(Properties.CursorResources.FoldedHandCursor));
          }
        }
        catch (Exception ex)
        {
          TPLogger.Error(ex);
        }

        return _foldedHandCursor;
      }
    }
  }
}
