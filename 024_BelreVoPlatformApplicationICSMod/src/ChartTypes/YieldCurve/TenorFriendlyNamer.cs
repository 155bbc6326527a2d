/*
 * Turns numeric tenors into short display labels. An exact NA.Val passes through, a few fixed
 * values below one map to named short tenors, other values below one give an empty string, and
 * values of one or more are floored to whole months and shown in years when divisible by twelve.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
  public static class TenorFriendlyNamer
  {
    public static IEnumerable<string> TranslateTenors(IEnumerable<double> tenors)
    {
      return tenors.Select(Friendlyize);
    }

    public static string Friendlyize(this double tenor)
    {
      if (tenor == NA.Val)
      {
        return NA.Val;
      }

      if (tenor.AlmostEqual(0.0))
      {
        return "O/N";
      }
      
      if (tenor.AlmostEqual(0.1))
      {
        return "SN";
      }
      
      if (tenor.AlmostEqual(0.25))
      {
        return "1W";
      }
      
      if (tenor.AlmostEqual(0.5))
      {
        return "2W";
      }
      
      if (tenor.AlmostEqual(0.75))
      {
        return "3W";
      }
      
      if (tenor < 1)
      {
        return string.Empty;
      }

      // Example: 18.7 floors to 18, which gives "18M", while 36 gives "3Y" and 12 gives "1Y".
      int monthsByTenor = Convert.ToInt32(Math.Floor(tenor)); // no fractional months here

      if (monthsByTenor % 12 == 0)
      {
        return string.Format("{0}Y", monthsByTenor / 12);
      }

      return string.Format("{0}M", monthsByTenor);
    }
  }
}
