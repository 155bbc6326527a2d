/*
 * Declares two generic delegates, one mapping a definition to a new one and one trying to remove a
 * feature, returning success with the result as out parameter, plus enums naming components,
 * dimensions and modes.
 */
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Model.Serialization.SeriesBehaviorSerialization.FieldBinStrategyFeatures
{
    internal delegate T ApplyFeatureHandler<T>(T def);

    internal delegate bool RemoveFeatureIfPresentHandler<T>(T def, out T newDef);

    internal enum Components
    {
        [Description("TimeSales")]
        TimeSales,
        [Description("RealTime")]
        RealTime
    }

    internal enum Dimensions
    {
        [Description("X")]
        X,
        [Description("Y")]
        Y
    }

    internal enum Mode
    {
        [Description("Historical")]
        Historical,
        [Description("Intraday")]
        Intraday
    }
}
