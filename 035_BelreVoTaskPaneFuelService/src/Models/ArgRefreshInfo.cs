/*
 * Holds formula arguments keyed by ID, and SetupArgumentIds copies each dictionary key into its
 * argument's ID so every argument carries the key it is stored under.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class ArgRefreshInfo
  {
    public Dictionary<string, Argument> Arguments { get; set; }

    public ArgRefreshInfo()
    {
      Arguments = new Dictionary<string, Argument>();
    }

    public void SetupArgumentIds()
    {
      if (Arguments != null)
      {
        foreach (var argument in Arguments)
        {
          argument.Value.ID = argument.Key;
        }
      }
    }
  }
}
