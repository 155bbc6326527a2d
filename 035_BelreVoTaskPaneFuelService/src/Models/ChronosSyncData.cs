/*
 * Plain data holder for a single calendar data string.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class ChronosSyncData
  {
    public string CalendarData { get; set; }
  }
}
