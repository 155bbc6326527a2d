/*
 * Offsets and counts that locate a rectangular chunk inside a larger grid.
 */
namespace BelreVo.LEO.CoiHook.CydaDex
{
  public interface IChunkMetadata
  {
    int ColumnOffset { get; }
    int ColumnCount { get; }
    int RowOffset { get; }
    int RowCount { get; }
  }
}
