/*
 * Plain data for one secondary audit entry: text, link and header flag.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class AuditControlSecondaryItem
  {
    public string Text { get; set; }

    public string Url { get; set; }

    public bool IsHeader { get; set; }
  }
}
