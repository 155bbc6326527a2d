/*
 * Declares the intraday transformation contract, which turns a dictionary of keyed real-time tick
 * arrays into one DataPoint array and can copy itself. It also names three relative calculation
 * methods, numbered 0 to 2.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    public interface IIntradayTransformation
    {
        DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn);
        IIntradayTransformation Copy();
    }

    public enum RelativeCalculationMethod
    {
        Subtraction = 0,
        Division = 1,
        IndexValue = 2
    }
}
