namespace BelreVo.Interop.VBA
{
  using System.Runtime.InteropServices;

  /// <summary>
  /// The VBA Collection as its coclass interface, which DMUtilities.CompatibleCollection implements.
  /// </summary>
  [ComImport, Guid("A4C4671C-499F-101B-BB78-00AA00383CBB")]
  public interface Collection : _Collection
  {
  }
}
