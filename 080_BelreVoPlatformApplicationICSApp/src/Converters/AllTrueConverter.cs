/*
 * Yields the base converter's TrueResult only when every bound boolean is true. An empty set
 * counts as all true.
 */
using System;
using System.Linq;
using System.Windows;

using log4net;

namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    public class AllTrueConverter : BooleanPredicateMulitConverter
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(AllTrueConverter));

        protected override bool ConvertPredicate(object[] values)
        {
            if (values == null)
            {
                throw new ArgumentNullException("values");
            }

            // The cast relies on the base Convert having already rejected null arrays and
            // non-boolean inputs.
            return values.All(v => (bool)v);
        }
    }
}
