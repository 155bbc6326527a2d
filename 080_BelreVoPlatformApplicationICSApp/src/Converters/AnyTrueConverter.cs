/*
 * Yields TrueResult when at least one bound boolean is true. An empty set yields FalseResult.
 */
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class AnyTrueConverter : BooleanPredicateMulitConverter
    {
        protected override bool ConvertPredicate(object[] values)
        {
            return values.Any(v => (bool)v);
        }
    }
}
