/*
 * Creates, modifies or deletes a chart shape on a slide, handing the chart work to
 * PresentationChartHandler. On create, the position comes from the shape-level fields, with a
 * fallback from the chart's own Position (or -1 when that is missing). Creation takes the atomic
 * route only when PowerPointUtilities is set to Atomic, a scratch slide exists and the
 * presentation has a window; otherwise it uses plain creation. Delete returns at once. Create and
 * modify then mark the context's text and font format as consumed.
 */
using System;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.Utilities.Office.Finster.Utilities;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.PowerPoint;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    class Chart : IFinsterShapeOperation
    {
        /// <summary>
        /// Returns the class name, "Chart". OperationsMap keys the shared instance by this value
        /// and matches container property names against it.
        /// </summary>
        public string OperationName { get { return GetType().Name; } }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId,
                                        IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            // Only a ShapeModification carries the Chart and position fields read below. Any other
            // container type throws an ArgumentException that names the actual type.
            var shapeModification = container as ShapeModification;
            if (shapeModification == null)
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);

            var chart = shapeModification.Chart;

            var slide = powerPointUtils.GetSlide(slideModification);
            Microsoft.Office.Interop.PowerPoint.Shape shape;

            switch (action)
            {
                case ActionType.create:
                    // Each coordinate passes the shape-level value to JsonUtilities.Optional, with
                    // a fallback taken from chart.Position. When the chart has no Position, the
                    // fallback is -1.
                    ShapePosition position = new ShapePosition()
                    {
                        Left = JsonUtilities.Optional<float>(shapeModification.Left, (float?) chart.Position?.Left ?? -1),
                        Top = JsonUtilities.Optional<float>(shapeModification.Top, (float?) chart.Position?.Top ?? -1),
                        Width = JsonUtilities.Optional<float>(shapeModification.Width, (float?) chart.Position?.Width ?? -1),
                        Height = JsonUtilities.Optional<float>(shapeModification.Height, (float?) chart.Position?.Height ?? -1)
                    };

                    // All three conditions must hold for the atomic route. If any one fails, for
                    // example when there is no scratch slide in the context, the chart is built
                    // directly on the target slide.
                    if (powerPointUtils.ChartCreateMethod == CreateChartMethod.Atomic &&
                        context.Scratch != null &&
                        HasActivatableWindow(slide))
                    {
                        shape = PresentationChartHandler.CreateChartAtomic(slide, context.Scratch.Slide, chart, position);
                    }
                    else
                    {
                        shape = PresentationChartHandler.CreateChart(slide, chart, position);
                    }

                    // Registers the new shape under shapeId, so that later modify or delete calls
                    // can find it through GetShape.
                    powerPointUtils.AddShape(shapeId, shape);
                    break;

                case ActionType.modify:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    PresentationChartHandler.ModifyChart(shape, chart);
                    break;

                case ActionType.delete:
                    shape = powerPointUtils.GetShape(slideModification, shapeId);
                    PresentationChartHandler.DeleteChart(shape);
                    // Returns before the consumed flags below are set, so a delete leaves the
                    // context unchanged.
                    return OperationStatus.Success;
            }

            // Reached after create or modify, and also for any other action value, which falls
            // through the switch without doing anything.
            context.TextConsumed = true;
            context.FontFormatConsumed = true;
            return OperationStatus.Success;
        }

        /// <summary>
        /// Reads the slide's parent as a Presentation and reports whether it has at least one
        /// window. Any exception, including a failed cast, yields false, which sends creation down
        /// the non-atomic path.
        /// </summary>
        private static bool HasActivatableWindow(Microsoft.Office.Interop.PowerPoint.Slide slide)
        {
            try
            {
                return ((Microsoft.Office.Interop.PowerPoint.Presentation)slide.Parent).Windows.Count > 0;
            }
            catch (System.Exception)
            {
                return false;
            }
        }
    }
}
