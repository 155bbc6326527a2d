/*
 * Refreshes the active PowerPoint object through ActiveObjectRefresher while a disposable context
 * from DisableLinkedObjectSelectionContext is held, so the whole refresh runs inside that context.
 */
namespace BelreVo.TaskPane.Lib
{
  using BelreVo.Interop.CoiDirector;
  using BelreVo.Utilities.Office;
  using BelreVo.Utilities.Office.PowerPoint;

  public static class ContextSelectionCommon
  {
    public static void RefreshWithoutContextChangePowerPoint(IActiveObjectSelection activeObject, ICoiDirectorInternal coiDirector)
    {
      using (PowerPoint.DisableLinkedObjectSelectionContext.GenerateDisableSelectionContext(activeObject))
      {
        ActiveObjectRefresher.RefreshActiveObject(activeObject, coiDirector);
      }
    }
  }
}
