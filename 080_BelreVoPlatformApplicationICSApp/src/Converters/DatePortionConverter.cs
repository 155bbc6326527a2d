/*
 * Supplies a day, abbreviated month and year default format to the shared DateTime formatting.
 */
namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class DatePortionConverter : DateTimeConverter
    {
        protected override string DefaultFormat
        {
            get { return "dd-MMM-yyyy"; }
        }
    }
}
