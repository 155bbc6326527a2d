/*
 * Turns a WPF Color into an HTML color string by rebuilding it as a System.Drawing color and
 * passing it to ColorTranslator.ToHtml.
 */
using System.Windows.Media;

namespace BelreVo.Platform.Browser.JavascriptRegistration
{
   public static class ColorExtensions
   {
      public static string GetFormattedColorString(this Color color)
      {
         return System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(color.A, color.R, color.G, color.B));
      }
   }
}
