using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Represents the set of levels used for fibonacci drawing tools
    /// </summary>
    public class FibonacciLevels
    {
        private readonly List<double> _fibonacciLevels;

        /// <summary>
        /// Gets the sorted collection of fibonacci levels
        /// </summary>
        public IEnumerable<double> Levels
        {
            get { return _fibonacciLevels; }
        }

        /// <summary>
        /// The array of default fibonacci levels used for all drawing tools
        /// </summary>
        public static readonly IEnumerable<double> DefaultFibonacciLevels = new List<double> { 0, 0.236, 0.382, 0.5, 0.618 };

        /// <summary>
        /// The default fibonacci level values for FDS Chart Retracement
        /// </summary>
        private static readonly IEnumerable<double> _defaultFibonacciRetracementLevels = new List<double> { 0, 0.236, 0.382, 0.5, 0.618, 0.764, 1.0, 1.618, 2.618, 4.236 };

        /// <summary>
        /// The default fibonacci level values for FDS Chart Arc Levels
        /// </summary>
        private static readonly IEnumerable<double> _defaultFibonacciArcLevels = new List<double> { 0.382, 0.5, 0.618 };

        /// <summary>
        /// The default fibonacci level values for FDS Chart Fan Levels
        /// </summary>
        private static readonly IEnumerable<double> _defaultFibonacciFanLevels = new List<double> { 0.382, 0.5, 0.618 };
        
        /// <summary>
        /// Represents the default fibonacci levels per tool, if a drawing tool is 
        /// not in the dictionary it will use the <see cref="DefaultFibonacciLevels"/> values.
        /// </summary>
        public static readonly Dictionary<DrawingTools, IEnumerable<double>> DefaultFibonacciLevelsPerTool = new Dictionary<DrawingTools, IEnumerable<double>>
        {
            { DrawingTools.FibonacciRetracements, _defaultFibonacciRetracementLevels },
            { DrawingTools.FibonacciArc, _defaultFibonacciArcLevels },
            { DrawingTools.FibonacciFan, _defaultFibonacciFanLevels }
        };

        /// <summary>
        /// Constructor
        /// </summary>
        public FibonacciLevels(IEnumerable<double> fibonacciLevels)
        {
            Contract.Requires(fibonacciLevels != null);
            // Levels are copied and sorted ascending, so later changes to the source do not affect
            // this set, and duplicates are kept. The attribute map relies on this order when it
            // writes levels and rebuilds the mask.
            _fibonacciLevels = new List<double>(fibonacciLevels.OrderBy(dbl => dbl));
        }
    }
}
