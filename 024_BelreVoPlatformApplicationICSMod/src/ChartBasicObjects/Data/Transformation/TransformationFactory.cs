/*
 * Builds the realtime transformation for a TransformationDefinition by switching on its Id.
 * Numeric arguments are read as text from the definition, passed through FqlUtils.ReplaceValues
 * with a lookup built from the caller's variables, and converted with NaConvert. A result equal to
 * NA.Val is rejected with InvalidOperationException, except for the stochastic arguments. Coloring
 * transformations take their colors from ColorParameters instead of the definition. The append
 * flag is forwarded to each windowed indicator; in WilliamsPercentRTransformation it makes a
 * repeated timestamp count as a new record.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System;
    using System.Diagnostics.Contracts;
    using log4net;
    using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
    using BelreVo.Platform.Application.ICS.Model.DataDefinition;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Utilities;

    /// <summary>
    /// Creates the data transformations defined using the TransformationDefinition class
    /// </summary>
    public static class TransformationFactory
    {
        /// <summary>
        /// Performs factory method to create chart data transformations from the
        /// definition class
        /// </summary>
        /// <param name="def">The chart data transformation definition</param>
        /// <param name="services">The service provider.</param>
        /// <param name="colorParameters">The color parameter info.</param>
        /// <param name="variables">The variables to replace in the fql</param>
        /// <param name="append">Whether or not this transformation is being appended to an existing realtime stream</param>
        /// <returns>The DataTransformation object associated with that definition object</returns>
        public static IIntradayTransformation CreateTransformation(
            TransformationDefinition def,
            IServiceProvider services,
            ColorParameters colorParameters,
            System.Collections.Generic.IDictionary<string, string> variables,
            bool append = false)
        {
            // The lookup is built once per call and shared by every argument parse below, so all
            // of them substitute from the same variables.
            var lookup = new TernarySearchTree<string>(false, variables);

            switch (def.Id)
            {
                case "Subtraction":
                    return new SubtractionTransformation();
                case "Simple Moving Average":
                    // The parsed period is written back into def.Args.BackwardPeriod. This call
                    // therefore changes the caller's definition as well as building the
                    // transformation, and the same happens in every case that parses a period.
                    def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                    return new SimpleMovingAverageTransformation(def.Args.BackwardPeriod, append);
                case "Rate Of Change(Momentum)":
                    def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                    return new RateOfChangeMomentumTransformation(def.Args.BackwardPeriod, append);
                case "Exponential Moving Average":
                    def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                    return new ExponentialMovingAverageTransformation(def.Args.BackwardPeriod, append);
                case "Money Flow":
                    def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                    return new MoneyFlowTransformation(def.Args.BackwardPeriod, append);
                case "Relative Strength Index (RSI)":
                    def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                    return new RelativeStrengthIndexTransformation(def.Args.BackwardPeriod, append);
                case "Bollinger Band High":
                    {
                        def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                        // Both Bollinger cases need a BackwardPeriod and a StandardDeviations
                        // argument. If either is missing or converts to NA, the call throws before
                        // any object is built.
                        double standardDeviations = ParseBollingerStandardDeviation(def, lookup);
                        return new BollingerBandHighTransformation(def.Args.BackwardPeriod, standardDeviations, append);
                    }
                case "Bollinger Band Low":
                    {
                        def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                        double standardDeviations = ParseBollingerStandardDeviation(def, lookup);
                        return new BollingerBandLowTransformation(def.Args.BackwardPeriod, standardDeviations, append);
                    }
                // The case label is the class's own Id constant, so changing that constant changes
                // the key this factory accepts.
                case UpDownColoringTransformation.Id:
                    return new UpDownColoringTransformation(colorParameters.UpColor, colorParameters.DownColor, colorParameters.NeutralColor);
                case "AlternatingDaysTransformation":
                    return new AlternatingDaysTransformation(colorParameters.DayColorOne, colorParameters.DayColorTwo);
                case "OffHourColorTransformation":
                    return new OffHourColorTransformation(colorParameters.OnHourColor, colorParameters.OffHourColor);
                case WilliamsPercentRTransformation.Id:
                    {
                        def.Args.BackwardPeriod = ParseBackwardsPeriod(def, lookup);
                        return new WilliamsPercentRTransformation(def.Args.BackwardPeriod, append);
                    }
                case "Stochastic Oscillator %K":
                    {
                        int kPeriods, kSlowingPeriods;
                        string kPer, kSlowPer;
                        // The return values of TryGetArgumentValue are ignored here. Unlike the
                        // other indicators, the stochastic arguments never throw for NA; an NA
                        // result becomes 0.
                        def.TryGetArgumentValue("K Periods", out kPer);
                        def.TryGetArgumentValue("K Slowing Periods", out kSlowPer);
                        kPeriods = NaConvert.Convert<int>(FqlUtils.ReplaceValues(kPer, lookup));
                        kSlowingPeriods = NaConvert.Convert<int>(FqlUtils.ReplaceValues(kSlowPer, lookup));
                        // Example: "K Periods" text that converts to NA gives kPeriods 0, and the
                        // transformation is still created.
                        kPeriods = kPeriods == NA.Val ? 0 : kPeriods;
                        kSlowingPeriods = kSlowingPeriods == NA.Val ? 0 : kSlowingPeriods;
                        return new StochasticOscillatorKTransformation(kPeriods, kSlowingPeriods, append);
                    }
                case "ADX Di-":
                    {
                        // All three ADX variants share ParseAdxSmoothingPeriod, so a missing or
                        // invalid "ADX Smoothing" argument throws for each of them.
                        int smoothingPeriod = ParseAdxSmoothingPeriod(def, lookup);
                        return new AverageDirectionIndexDiNegTransformation(smoothingPeriod, append);
                    }
                case "ADX Di+":
                    {
                        int smoothingPeriod = ParseAdxSmoothingPeriod(def, lookup);
                        return new AverageDirectionIndexDiPosTransformation(smoothingPeriod, append);
                    }
                case "ADX":
                    {
                        int smoothingPeriod = ParseAdxSmoothingPeriod(def, lookup);
                        return new AverageDirectionIndexTransformation(smoothingPeriod, append);
                    }
                default:
                    // Unrecognized ids, including misspellings, produce an NaTransformation
                    // instead of an error.
                    return new NaTransformation();
            }
        }

        /// <summary>
        /// Needs a "StandardDeviations" argument. Separate messages tell an absent argument apart
        /// from one that converts to NA.
        /// </summary>
        private static double ParseBollingerStandardDeviation(TransformationDefinition def, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(def != null);
            double standardDeviation = 0;
            string stDev;

            if (def.TryGetArgumentValue("StandardDeviations", out stDev))
            {
                standardDeviation = NaConvert.Convert<double>(FqlUtils.ReplaceValues(stDev, ternarySearchTree));
                if (standardDeviation == NA.Val)
                {
                    throw new InvalidOperationException("Bollinger Band needs valid Standard Deviation");
                }
            }
            else
            {
                throw new InvalidOperationException("Bollinger Band needs Standard Deviation");
            }

            return standardDeviation;
        }

        /// <summary>
        /// Same pattern as ParseBollingerStandardDeviation, but reads "ADX Smoothing" as an int.
        /// </summary>
        private static int ParseAdxSmoothingPeriod(TransformationDefinition def, TernarySearchTree<string> ternarySearchTree)
        {
            Contract.Requires(def != null);
            int smoothingPeriod = 0;
            string smoothingPer;
            if (def.TryGetArgumentValue("ADX Smoothing", out smoothingPer))
            {
                smoothingPeriod = NaConvert.Convert<int>(FqlUtils.ReplaceValues(smoothingPer, ternarySearchTree));
                if (smoothingPeriod == NA.Val)
                {
                    throw new InvalidOperationException("ADX needs valid smoothing period");
                }
            }
            else
            {
                throw new InvalidOperationException("ADX needs smoothing period");
            }

            return smoothingPeriod;
        }

        /// <summary>
        /// Reads "BackwardPeriod" after variable substitution. Only an absent or NA value is
        /// rejected here; any range check, such as a positive period, is left to the constructed
        /// transformation.
        /// </summary>
        private static int ParseBackwardsPeriod(TransformationDefinition def, TernarySearchTree<string> ternarySearchTree)
        {
            string period;
            int per;

            if (def.TryGetArgumentValue("BackwardPeriod", out period))
            {
                per = NaConvert.Convert<int>(FqlUtils.ReplaceValues(period, ternarySearchTree));
                if (per == NA.Val)
                {
                    throw new InvalidOperationException("Backwards Period needs valid period");
                }
            }
            else
            {
                throw new InvalidOperationException("Backwards Period needs period");
            }

            return per;
        }
    }
}
