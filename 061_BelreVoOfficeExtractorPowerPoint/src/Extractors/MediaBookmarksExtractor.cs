/*
 * Copies each bookmark in a PowerPoint media bookmark collection into a new list of schema
 * bookmarks, keeping each one's index, name and position. A null or empty collection yields an
 * empty list.
 */
using System.Collections.Generic;

using ComMediaBookmarks = Microsoft.Office.Interop.PowerPoint.MediaBookmarks;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
  internal static class MediaBookmarksExtractor
  {
    public static List<Core.Schema.MediaBookmark> Extract(ComMediaBookmarks mediaBookmarks)
    {
      var list = new List<Core.Schema.MediaBookmark>();
      if (mediaBookmarks == null || mediaBookmarks.Count == 0)
      {
        return list;
      }

      try
      {
        foreach (Microsoft.Office.Interop.PowerPoint.MediaBookmark mb in mediaBookmarks)
        {
          list.Add(new Core.Schema.MediaBookmark
          {
            Index    = mb.Index,
            Name     = mb.Name,
            Position = mb.Position
          });
        }

        return list;
      }
      catch
      {
        // A COM failure partway through the loop returns the bookmarks gathered so far instead of
        // throwing.
        return list;
      }
    }
  }
}
