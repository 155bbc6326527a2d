namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// For 3D bar charts, specifies the shape of the bars.
  /// </summary>
  public enum ChartBarShape
  {
    /// <summary>
    /// Default numbering starting at 0, so values are not tied to the host's numbers for bar
    /// shapes.
    /// </summary>
    Box,                // xlBox
    PyramidToPoint,     // xlPyramidToPoint
    PyramidToMax,       // xlPyramidToMax
    Cylinder,           // xlCylinder
    ConeToPoint,        // xlConeToPoint
    ConeToMax,          // xlConeToMax
    Unknown
  }
}
