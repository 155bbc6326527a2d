/*
 * Protobuf-mapped enums for table alignment and for what a reference points at. Each OriginalName
 * keeps the proto name, and every enum reserves zero for an unknown value.
 */
using Google.Protobuf.Reflection;

namespace BelreVo.Protobuf.Stach.V2.Table
{
  public enum HorizontalAlignment
  {
    [OriginalName("UNKNOWN_HALIGN")] UnknownHalign = 0,
    [OriginalName("LEFT")] Left = 1,
    [OriginalName("CENTER")] Center = 2,
    [OriginalName("RIGHT")] Right = 3,
  }

  /// <summary>
  /// Members run from the whole table down to a single cell.
  /// </summary>
  public enum ReferenceType
  {
    [OriginalName("UNKNOWN_REFERENCE_TYPE")] UnknownReferenceType = 0,
    [OriginalName("TABLE")] Table = 1,
    [OriginalName("COLUMN")] Column = 2,
    [OriginalName("ROW")] Row = 3,
    [OriginalName("CELL")] Cell = 4,
  }

  public enum VerticalAlignment
  {
    [OriginalName("UNKNOWN_VALIGN")] UnknownValign = 0,
    [OriginalName("TOP")] Top = 1,
    [OriginalName("MIDDLE")] Middle = 2,
    [OriginalName("BOTTOM")] Bottom = 3,
  }
}
