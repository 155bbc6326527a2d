/*
 * Whether a Stach table is column- or row-organized, and which axis the metadata describes.
 */
namespace BelreVo.LEO.CoiHook.Stach
{
  public enum StachType
  {
    ColumnOrganized,
    RowOrganized
  }

  public enum MetadataFor
  { 
    ForRows, 
    ForColumns 
  }
}
