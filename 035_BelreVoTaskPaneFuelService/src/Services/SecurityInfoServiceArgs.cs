/*
 * Request arguments holding a set of symbols; uses the base's parameterless constructor rather
 * than ServiceVersion.TaskPaneService.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.FuelService;

namespace BelreVo.TaskPane.FuelService.Services
{
  public class SecurityInfoServiceArgs : ServiceArgsBase
  {

    public SecurityInfoServiceArgs(ISet<string> symbols) : base()
    {
      Symbols = symbols;
    }

    public ISet<string> Symbols { get; set; }

  }
}
