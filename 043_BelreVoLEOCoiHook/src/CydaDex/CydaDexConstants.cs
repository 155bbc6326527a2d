/*
 * Shared string and numeric constants for the CydaDex formula code: option key names with a
 * case-insensitive lookup, accepted label values, NA sentinels for each data type, configuration
 * setting names, long-running request defaults and layout offsets. Nested static classes group
 * related values, so callers write names such as CoreOptionsKeys.Date.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.CydaDex
{
  public static class CydaDexConstants
  {
    // Allows us to replace the ALVATEC data for a specific column. For example in cases where we want to replace
    // BelreVoEntityId with a big full company name.
    public const string ColumnIdForRowLabels = @"rowLabels";

    public static class CoreOptionsKeys
    {
      public const string Date = @"Date";
      public const string Labels = @"Labels";
      public const string Currency = @"Currency";
      public const string Calendar = @"Calendar";
      public const string Frequency = @"Frequency";
      public const string Period = @"Period";
      public const string ReportFormat = @"ReportFormat";
      public const string DateAlignment = @"DateAlignment";

      /// <summary>
      /// Holds the same eight key constants declared above. A key added as a constant must also be
      /// added here, or IncludesKey will reject it.
      /// </summary>
      private static readonly HashSet<string> _keysSet = new HashSet<string>(new[]
      {
        Labels,
        Date,
        Calendar,
        Frequency,
        Currency,
        ReportFormat,
        DateAlignment,
        Period,
      }, StringComparer.OrdinalIgnoreCase);

      /// <summary>
      /// Matches any casing of a listed key, because the set uses OrdinalIgnoreCase. For example,
      /// "date" and "DATE" both match Date, while an unlisted key such as "Foo" gives false.
      /// </summary>
      public static bool IncludesKey(string key)
      {
        return _keysSet.Contains(key);
      }
    }

    public static class CoreOptionsValues
    {
      public const string LabelsOn = @"on";
      public const string LabelsOff = @"off";
      public const string LabelsYes = @"yes";
      public const string LabelsNo = @"no";
      public const string LabelsAll = @"all";
      public const string LabelsNone = @"none";
      public const string LabelsDataItems = @"dataitems";
      public const string LabelsCompanyNames = @"companynames";
    }

    public static class DataHubNaValues
    {
      public const string String = @"@NA";
      /// <summary>
      /// Integer NA sentinel, the smallest possible int value.
      /// </summary>
      public const int Int = int.MinValue;
      // Big Negative Int.
      // Interop doesn't define constants (i.e. Excel.Constants.XlCVError.xlErrNA) for double or floats, so we needed our own constant. -10^22 was decided.
      public const float Float = -1e+22f;
      /// <summary>
      /// Float widened to double does not equal this value exactly, because a float cannot hold
      /// 10^22 precisely. Compare doubles against Double, not Float.
      /// </summary>
      public const double Double = -1e+22;
    }

    #region Configuration Settings
    /// <summary>
    /// Names of configuration settings; only the keys are defined here, not their values or
    /// defaults.
    /// </summary>
    public const string UsePOCEndpointSetting = @"CydaDexUsePOCEndpoint";
    public const string DebugDirectorySetting = @"CydaDexDebugDir";
    public const string DebugExceptionsSetting = @"CydaDexExceptions";
    public const string PumpingSleepMsSetting = @"PumpingSleepMs";
    public const string EnableThreadDebuggingSetting = @"EnableThreadDebugging";
    public const string DisableLightStepSetting = @"DisableLightStep";
    public const string StachFormatRegexSetting = @"StachFormatRegex";
    public const string DisableAlvatecReportTextPrefixSetting = @"DisableAlvatecReportTextPrefix";

    public const string AlvatecReportPrefixNonNumericStringsSetting =
      @"AlvatecReportPrefixNonNumericStrings";

    public const string EnableGarbageCollection = @"EnableGarbageCollection";
    public const string ExcelToActiveRenderingImplSetting = @"ExcelToActiveRenderingImpl";

    public const string DisableExcelEventsOnWbCloseForAlvatecReportSetting =
      @"DisableExcelEventsOnWbCloseForAlvatecReport";

    public const string TimeoutSetting = @"Timeout";
    public const string LRRDeadlineSetting = @"LRRDeadline";

    #endregion Configuration Settings

    public static class LongRunningRequestDefaults
    {
      /// <summary>
      /// Default timeout and long-running deadline. The deadline is the smaller of the two.
      /// </summary>
      public const uint Timeout = 120000;
      public const uint LongRunningDeadline = 50000;
    }

    public const string RegistryKeyName = @"CYDADEX";
    public const string RegistryLRRSubKeyName = @"LRR";
    public const int DefaultDataCellOffsetFromXAxis = 4;

    /// <summary>
    /// Look at PRD-27562 for an explanation as to why this number exists.
    /// </summary>
    public const int ColumnOffsetForYAxisLabelsWithYAxisSetInput = -3;

    public const string ExcelNaValue = @"#N/A";
  }
}
