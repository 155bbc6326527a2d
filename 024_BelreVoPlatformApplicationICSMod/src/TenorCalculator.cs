/*
 * Gives each distinct tenor an integer rank, here called a niner, that grows along the sorted
 * tenors by a step sized to the gap from the previous tenor. Tenors are keyed as floor(tenor ×
 * 100); AddTenors inserts new keys and recomputes every rank only if at least one key was new. The
 * NA value is seeded as a key mapping to itself and is left out of the ranking, AllTenors and
 * AllPairs.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal class TenorCalculator
    {
        /// <summary>
        /// Keys are scaled tenors from RawTenorToCalculatorTenor; values are ranks, with -1 only
        /// between insertion and the re-ranking loop.
        /// </summary>
        private readonly Dictionary<int, int> _tenorToNiner = new Dictionary<int, int>();

        public TenorCalculator()
        {
            _tenorToNiner.Add((int)NA.Val, (int)NA.Val);
        }

        /// <summary>
        /// Also removes the NA entry seeded by the constructor.
        /// </summary>
        public void Clear()
        {
            _tenorToNiner.Clear();
        }

        public void AddTenors(IEnumerable<double> tenors)
        {
            Contract.Requires(tenors != null);

            var distinctCalculatorTenors = false;
            foreach (var rawTenor in tenors)
            {
                int calculatorTenor = RawTenorToCalculatorTenor(rawTenor);
                if (!_tenorToNiner.ContainsKey(calculatorTenor))
                {
                    _tenorToNiner.Add(calculatorTenor, -1);
                    distinctCalculatorTenors = true;
                }
            }

            //the tenors we want to add have already been accounted for, short circuit!
            if (!distinctCalculatorTenors)
            {
                return;
            }

            // Ranks are rebuilt from scratch over all keys, so an existing tenor's rank can shift
            // when a new one lands before it. Example: tenors 0.25, 1, 10 and 30 become keys 25,
            // 100, 1000 and 3000; the gaps are 75, 900 and 2000, so the ranks go 1, 2, 3, 5.
            var tenorKeys = new List<int>(_tenorToNiner.Keys);

            tenorKeys.Sort();

            //was the last element the NA? skip it
            int ninerTranslator = 0;

            int lastValidCalculatorTenor = -1;
            foreach (var calculatorTenor in
                tenorKeys.Where(tk => tk != NA.Val))
            {
                if (lastValidCalculatorTenor == -1)
                {
                    //calculatorTenor is the first tenor run, it should get n!in-1 ranking
                    ninerTranslator = 1;
                }
                else
                {
                    int delta = calculatorTenor - lastValidCalculatorTenor;
                    ninerTranslator += MagicTranslator(delta);
                }

                _tenorToNiner[calculatorTenor] = ninerTranslator;

                lastValidCalculatorTenor = calculatorTenor;
            }
        }

        public bool TryGetNiner(double tenor, out int niner)
        {
            int calculatorTenor = RawTenorToCalculatorTenor(tenor);
            return _tenorToNiner.TryGetValue(calculatorTenor, out niner);
        }

        /// <summary>
        /// Throws KeyNotFoundException for a tenor that was never added; TryGetNiner is the
        /// non-throwing form.
        /// </summary>
        public int GetNiner(double tenor)
        {
            int calculatorTenor = RawTenorToCalculatorTenor(tenor);
            return _tenorToNiner[calculatorTenor];
        }

        public IEnumerable<double> AllTenors()
        {
            return _tenorToNiner.Keys.Where(x => x != NA.Val).Select(tenor => CalculatorTenorToRawTenor(tenor)).OrderBy(x => x);
        }

        /// <summary>
        /// Gaps are in hundredths of a tenor: under 1200 adds 1, under 6000 adds 2, under 12000
        /// adds 4, and anything larger adds 6. The keys are sorted and distinct, so delta is always
        /// positive.
        /// </summary>
        private int MagicTranslator(int delta)
        {
            Contract.Requires(delta > 0);

            if (delta < 12 * 100)
            {
                return 1;
            }
            if (delta < 60 * 100)
            {
                return 2;
            }
            if (delta < 12 * 1000)
            {
                return 4;
            }
            return 6;
        }

        internal IEnumerable<KeyValuePair<double, int>> AllPairs()
        {
            // Filters on the value, which drops the seeded NA pair because its value is NA.Val.
            return _tenorToNiner.Where(x => x.Value != NA.Val).Select(kvpdi => new KeyValuePair<double, int>(CalculatorTenorToRawTenor(kvpdi.Key), kvpdi.Value));
        }

        private int RawTenorToCalculatorTenor(double rawTenor)
        {
            if (rawTenor == NA.Val)
            {
                return (int)NA.Val;
            }
            // Converting to decimal first avoids binary rounding before the floor: 0.29 × 100 as a
            // double is 28.999999999999996 and would floor to 28, while the decimal path gives 29.
            // Digits past the second decimal place are truncated, so 1.239 maps to 123.
            return System.Convert.ToInt32(System.Math.Floor(System.Convert.ToDecimal(rawTenor)*100));
        }

        private double CalculatorTenorToRawTenor(int calculatorTenor)
        {
            if (calculatorTenor == NA.Val)
            {
                return (double)NA.Val;
            }
            // Inverse of the scaling, exact only up to that truncation: 123 becomes 1.23.
            return System.Convert.ToDouble(calculatorTenor) / 100;
        }
    }
}
