/*
 * Represents a yield-curve spread mode as a small immutable subclass tagged with its
 * YieldCurveSpreadMode value, where only AgainstSeries carries extra data, a series number. Create
 * maps each enum value to its subclass. YieldCurveSpreadModeConverter reads the "SpreadModeType"
 * and "SeriesNumber" JSON properties and builds the object through that same factory, so
 * serialized modes come back as the matching subclass.
 */
using System;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve
{
  /// <summary>
  /// Opt-in serialization means only the fields marked JsonProperty are written, here the mode type
  /// and, for AgainstSeries, the series number.
  /// </summary>
  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public abstract class SpreadMode
  {
    [JsonProperty("SpreadModeType")]
    readonly YieldCurveSpreadMode _spreadModeType;

    /// <summary>
    /// For AgainstSpecificSeries, a null parameter gives series 1; otherwise the parameter is
    /// unboxed to int, so a boxed value of another type throws InvalidCastException. Other modes
    /// ignore the parameter, and an unknown value throws.
    /// </summary>
    public static SpreadMode Create(YieldCurveSpreadMode spreadModeType, object spreadModeParam = null)
    {
      switch (spreadModeType)
      {
        case YieldCurveSpreadMode.FromLatest: return new SpreadFromLatest();
        case YieldCurveSpreadMode.FromEarliest: return new SpreadFromEarliest();
        case YieldCurveSpreadMode.Sequential: return new SequentialSpread();
        case YieldCurveSpreadMode.AgainstSpecificSeries: return new AgainstSeries((int)(spreadModeParam ?? 1));
        case YieldCurveSpreadMode.BaseCurve: return new BaseCurve();
        default: throw new ArgumentOutOfRangeException();
      }
    }
    /// <summary>
    /// The parse ignores case. When it fails, mode keeps the enum's default value and that value is
    /// returned.
    /// </summary>
    internal static YieldCurveSpreadMode ParseSpreadModeEnum(string enumAsStr)
    {
      YieldCurveSpreadMode mode;
      Enum.TryParse(enumAsStr, true, out mode);
      return mode;
    }

    public YieldCurveSpreadMode SpreadModeType
    {
      get { return _spreadModeType; }
    }

    protected SpreadMode(YieldCurveSpreadMode spreadModeType)
    {
      _spreadModeType = spreadModeType;
    }

    [JsonConstructor]
    private SpreadMode()
    {
    }
  }

  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public class SequentialSpread : SpreadMode
  {
    public SequentialSpread() : base(YieldCurveSpreadMode.Sequential) { }
  }

  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public class SpreadFromEarliest : SpreadMode
  {
    public SpreadFromEarliest() : base(YieldCurveSpreadMode.FromEarliest) { }
  }

  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public class SpreadFromLatest : SpreadMode
  {
    public SpreadFromLatest() : base(YieldCurveSpreadMode.FromLatest) { }
  }

  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public class BaseCurve : SpreadMode
  {
    public BaseCurve() : base(YieldCurveSpreadMode.BaseCurve) { }
  }

  [Serializable]
  [JsonObject(MemberSerialization.OptIn)]
  public class AgainstSeries : SpreadMode
  {
    [JsonProperty("SeriesNumber")]
    readonly int _seriesNumber;
    public int SeriesNumber { get { return _seriesNumber; } }
    public AgainstSeries(int seriesNumber) : base(YieldCurveSpreadMode.AgainstSpecificSeries)
    {
      _seriesNumber = seriesNumber;
    }
  }

  public class YieldCurveSpreadModeConverter : JsonCreationConverter<SpreadMode>
  {
    protected override SpreadMode Create(Type objectType, JObject jObject)
    {
      // A missing SpreadModeType yields a null string, which falls to the enum default through
      // ParseSpreadModeEnum.
      YieldCurveSpreadMode mode = SpreadMode.ParseSpreadModeEnum((string)jObject["SpreadModeType"]);

      switch (mode)
      {
        case YieldCurveSpreadMode.AgainstSpecificSeries:
          // SeriesNumber must be present here, and its value always reaches Create, so the default
          // of 1 applies only to direct Create calls.
          int seriesNum = (int)jObject["SeriesNumber"];
          return SpreadMode.Create(mode, seriesNum);
        case YieldCurveSpreadMode.FromEarliest:
        case YieldCurveSpreadMode.FromLatest:
        case YieldCurveSpreadMode.Sequential:
        case YieldCurveSpreadMode.BaseCurve:
          return SpreadMode.Create(mode);
        default:
          throw new ArgumentOutOfRangeException();
      }
    }
  }
}
