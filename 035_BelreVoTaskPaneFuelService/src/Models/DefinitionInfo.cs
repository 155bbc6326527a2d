/*
 * Holds a definition as HTML text together with a URL.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class DefinitionInfo
  {
    public string Html { get; set; }

    public string Url { get; set; }
  }
}
