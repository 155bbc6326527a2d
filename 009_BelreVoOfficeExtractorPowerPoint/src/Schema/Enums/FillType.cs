namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
  /// <summary>
  /// FillFormat.Visible / FillFormat.Fore* types (by effective fill type).
  /// </summary>
  public enum FillType
  {
    /// <summary>
    /// Explicit values shown beside each member; -2 marks mixed fills, and 0 is Unknown and the
    /// default.
    /// </summary>
    Solid = 1,         // xlFillSolid  (Visible == 1)
    Patterned = 2,     // xlFillPatterned
    Gradient = 3,      // xlFillGradient
    Textured = 4,      // xlFillTextured
    Background = 5,    // xlFillBackground
    Picture = 6,       // xlFillPicture
    Mixed = -2,        // xlMixed
    Unknown = 0
  }
}
