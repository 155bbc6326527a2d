/*
 * Chooses the DrawStyleAlgorithm subclass from the runtime type of the target style's category and
 * passes it the same parameters.
 */
namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using System;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms;
    using BelreVo.Platform.Application.ICS.Model;

    internal sealed class DrawStyleAlgorithmFactory
    {
        public static DrawStyleAlgorithm Create(AlgorithmApplyDrawStyleParameters parameters)
        {
            Contract.Requires(parameters != null);

            // TargetDrawStyle cannot be null here because the parameters constructor requires it.
            IDrawStyleCategory drawStyleCategory = parameters.TargetDrawStyle.DrawStyleCategory;
            DrawStyleAlgorithm result;

            // Type tests run in order: line, high-low-close, open-high-low-close, then unknown.
            // Any other category type raises NotSupportedException; there is no fallback
            // algorithm.
            if (drawStyleCategory is LineDrawStyleCategory)
            {
                result = new LineDrawStyleAlgorithm(parameters);
            }
            else if (drawStyleCategory is HighLowCloseDrawStyleCategory)
            {
                result = new HighLowCloseDrawStyleAlgorithm(parameters);
            }
            else if (drawStyleCategory is OpenHighLowCloseDrawStyleCategory)
            {
                result = new OpenHighLowCloseDrawStyleAlgorithm(parameters);
            }
            else if (drawStyleCategory is UnknownDrawStyleCategory)
            {
                result = new UnknownDrawStyleAlgorithm(parameters);
            }
            else
            {
                throw new NotSupportedException("Could not find DrawStyleAlgorithm for IDrawStyleCategory");
            }

            return result;
        }
    }
}
