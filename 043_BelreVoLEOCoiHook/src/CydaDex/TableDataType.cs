namespace BelreVo.LEO.CoiHook.CydaDex
{


  // If TableDataType changes, configuration in AtlExtractionExcelRenderingUtilitiesV2.cs
  // should be changed to match.
  public enum TableDataType
  {
    /// <summary>
    /// Member order fixes the numeric values. Keep it in step with the rendering configuration
    /// named above.
    /// </summary>
    StachV2Package,
    ExcelFile
  }
}
