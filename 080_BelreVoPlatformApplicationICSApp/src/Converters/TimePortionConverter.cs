/*
 * Supplies a 24-hour hours, minutes and seconds default format to the shared DateTime formatting.
 */
namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class TimePortionConverter : DateTimeConverter
    {
        protected override string DefaultFormat
        {
            get { return "HH:mm:ss"; }
        }
    }
}
