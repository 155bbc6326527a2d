/*
 * Builds a schema MediaFormat snapshot from a PowerPoint media format object. It copies the audio,
 * video, timing, fade and volume properties directly, maps the resampling status through
 * ShapeEnumConverter and collects bookmarks through MediaBookmarksExtractor. A null input or any
 * exception while reading yields null, so callers get a fully filled record or nothing.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

using ComMediaFormat = Microsoft.Office.Interop.PowerPoint.MediaFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
  internal static class MediaFormatExtractor
  {
    public static MediaFormat Extract(ComMediaFormat mediaFormat)
    {
      try
      {
        if (mediaFormat == null)
        {
          return null;
        }

        // MediaBookmarksExtractor absorbs errors raised while it enumerates the bookmarks. A
        // failure reading the MediaBookmarks property itself, or that collection's Count, still
        // lands in this method's catch and nulls the whole record.
        return new MediaFormat
        {
          AudioCompressionType = mediaFormat.AudioCompressionType,
          AudioSamplingRate    = mediaFormat.AudioSamplingRate,
          EndPoint             = mediaFormat.EndPoint,
          FadeInDuration       = mediaFormat.FadeInDuration,
          FadeOutDuration      = mediaFormat.FadeOutDuration,
          IsEmbedded           = mediaFormat.IsEmbedded,
          IsLinked             = mediaFormat.IsLinked,
          Length               = mediaFormat.Length,
          Muted                = mediaFormat.Muted,
          ResamplingStatus     = ShapeEnumConverter.ConvertMediaTaskStatus(mediaFormat.ResamplingStatus),
          SampleHeight         = mediaFormat.SampleHeight,
          SampleWidth          = mediaFormat.SampleWidth,
          StartPoint           = mediaFormat.StartPoint,
          VideoCompressionType = mediaFormat.VideoCompressionType,
          VideoFrameRate       = mediaFormat.VideoFrameRate,
          Volume               = mediaFormat.Volume,
          MediaBookmarks       = MediaBookmarksExtractor.Extract(mediaFormat.MediaBookmarks)
        };
      }
      catch
      {
        return null;
      }
    }
  }
}
