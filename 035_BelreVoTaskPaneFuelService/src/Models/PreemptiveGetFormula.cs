/*
 * A formula name paired with a screening flag.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class PreemptiveGetFormula
  {
    public string Name { get; set; }

    public bool IsScreening { get; set; }
  }
}
