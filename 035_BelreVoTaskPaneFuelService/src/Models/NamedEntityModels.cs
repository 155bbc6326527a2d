/*
 * Response shape for named entity lookups: return types, each naming its extra fields, and
 * per-symbol results whose matches carry a unique ID, name, type and extra field values.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class NamedEntityResponse
  {
    public List<NamedEntityReturnType> ReturnTypes { get; set; }

    public List<NamedEntityResult> Results { get; set; }
  }

  public class NamedEntityReturnType
  {
    public string Name { get; set; }

    public List<string> ExtraFieldNames { get; set; }
  }

  public class NamedEntityResult
  {
    public string Symbol { get; set; }

    public List<NamedEntityMatch> Matches { get; set; }
  }

  public class NamedEntityMatch
  {
    public string UniqueID { get; set; }

    public string Name { get; set; }

    public string Type { get; set; }

    public List<string> ExtraFields { get; set; }
  }
}
