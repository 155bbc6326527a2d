/*
 * Declares two Office enums with TypeIdentifier so the runtime treats each as equivalent to the
 * same-named enum in the Office type library. Values cross COM as plain integers, so renumbering
 * one breaks the match.
 */
namespace Microsoft.Office.Core
{
  using System.Runtime.InteropServices;

  [TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoShapeType")]
  public enum MsoShapeType
  {
    msoAutoShape = 1,
    msoCallout = 2,
    msoCanvas = 0x14,
    msoChart = 3,
    msoComment = 4,
    msoDiagram = 0x15,
    msoEmbeddedOLEObject = 7,
    msoFormControl = 8,
    msoFreeform = 5,
    msoGroup = 6,
    msoInk = 0x16,
    msoInkComment = 0x17,
    msoLine = 9,
    msoLinkedOLEObject = 10,
    msoLinkedPicture = 11,
    msoMedia = 0x10,
    msoOLEControlObject = 12,
    msoPicture = 13,
    msoPlaceholder = 14,
    msoScriptAnchor = 0x12,
    msoShapeTypeMixed = -2,
    msoSlicer = 0x19,
    msoSmartArt = 0x18,
    msoTable = 0x13,
    msoTextBox = 0x11,
    msoTextEffect = 15
  }

  [TypeIdentifier("2df8d04c-5bfa-101b-bde5-00aa0044de52", "Microsoft.Office.Core.MsoTriState")]
  public enum MsoTriState
  {
    msoCTrue = 1,
    msoFalse = 0,
    msoTriStateMixed = -2,
    msoTriStateToggle = -3,
    /// <summary>
    /// msoTrue is -1, the COM VARIANT_BOOL true, while msoCTrue is 1, so a test against 1 alone
    /// misses msoTrue.
    /// </summary>
    msoTrue = -1
  }
}
