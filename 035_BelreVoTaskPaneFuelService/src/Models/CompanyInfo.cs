/*
 * Plain company data: symbol, name and typeahead fields, plus a child entry pairing a name with an
 * integer color.
 */
namespace BelreVo.TaskPane.FuelService.Models
{
  public class CompanyInfo
  {
    public string Symbol { get; set; }

    public string Name { get; set; }

    public string InfoSyvarel { get; set; }

    public string InfoTypeaheadCategory { get; set; }
  }

  public class CompanyInfoChild
  {
    public string Name { get; set; }

    public int Color { get; set; }
  }

}
