/*
 * A name and value pair, as listed in ChartInfo.ChartReferences.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class DetailReference
  {
    public string Name { get; set; }
    public string Value { get; set; }
  }
}
