/*
 * Clears a saved pop-out state by deleting its registry subkey through the FDS settings interop
 * object.
 */
namespace BelreVo.TaskPane.Lib
{
  using System;
  using System.Windows.Forms;
  using BelreVo.Interop.FDSSettingsDLL;

  public class PopoutRegStore : AppSpecificRegStore
  {
    private const String PopState = "PopState";
    public override string RegistryPath => base.RegistryPath + AppSpecificRegStore.PoppableSubPath;

    public void ClearPop()
      {
          try
          {
              FDSSettingsClass settingsObj = new FDSSettingsClass();
              // ClearPop opens base.RegistryPath, which lacks PoppableSubPath, so PopState is
              // deleted under the parent key. Any failure is replaced by an exception carrying
              // only the method name.
              RegistryStore.OpenForWrite(settingsObj, base.RegistryPath);
              settingsObj.deleteSubKey(PopoutRegStore.PopState);
              settingsObj.close();
          }
          catch (Exception)
          {
              throw new Exception("PopoutRegStore.ClearPop");
          }
      }
  }
}
