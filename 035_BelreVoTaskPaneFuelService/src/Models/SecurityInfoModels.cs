/*
 * Security info response: a list of securities, each with unique ID, symbol, ticker, name and
 * equity ID.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class SecurityInfoResponse
  {
    public List<SecurityInfo> Results { get; set; }
  }

  public class SecurityInfo
  {
    public string UniqueID { get; set; }

    public string Symbol { get; set; }

    public string Ticker { get; set; }

    public string Name { get; set; }

    public string EquityID { get; set; }
  }
}
