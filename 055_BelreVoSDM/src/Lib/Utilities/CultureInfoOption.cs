/*
 * Wraps a CultureInfo so it can be shown as a choice. ToString formats 123456.78 with the
 * culture's "N" number format, which gives "123,456.78" for en-US. Two options are equal when
 * their cultures are equal.
 */
namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using System.Globalization;

    public class CultureInfoOption : IEquatable<CultureInfoOption>
    {
        private const double NumberExample = 123456.78;
        public readonly CultureInfo CultureInfo;
        public CultureInfoOption(CultureInfo info)
        {
            CultureInfo = info;
        }

        public override string ToString()
        {
            return NumberExample.ToString("N", CultureInfo.NumberFormat);
        }

        public bool Equals(CultureInfoOption other)
        {
            if (other == null)
            {
                return false;
            }

            return CultureInfo.Equals(other.CultureInfo);
        }
    }
}
