/*
 * Lists bullet kinds for list styles; values are implicit, so reordering members changes their
 * numbers, and BulletMixed is the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ModifyListStyle.BulletType (PowerPoint.PpBulletType).
    /// </summary>
    public enum BulletType
    {
        BulletMixed,
        BulletNone,
        BulletUnnumbered,  // PpBulletUnnumbered
        BulletNumbered,    // PpBulletNumbered
        BulletPicture,
        Unknown
    }
}
