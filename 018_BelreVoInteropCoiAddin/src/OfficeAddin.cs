using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiAddin
{
  #region Event Interfaces
  /// <summary>
  /// Managed view of the _IOfficeAddinEvents source interface: one event per method, connected
  /// through _IOfficeAddinEvents_EventProvider.
  /// </summary>
  [ComEventInterface(typeof(_IOfficeAddinEvents), typeof(_IOfficeAddinEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
  public interface _IOfficeAddinEvents_Event
  {
    event _IOfficeAddinEvents_OnCoiButtonClickedEventHandler OnCoiButtonClicked;
    event _IOfficeAddinEvents_OnRepurposedCommandEventHandler OnRepurposedCommand;
    event _IOfficeAddinEvents_OnWordCommandEventEventHandler OnWordCommandEvent;
  }

  /// <summary>
  /// Managed view of the _IOfficeAddinMenuEvents source interface, connected through
  /// _IOfficeAddinMenuEvents_EventProvider.
  /// </summary>
  [ComEventInterface(typeof(_IOfficeAddinMenuEvents), typeof(_IOfficeAddinMenuEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
  public interface _IOfficeAddinMenuEvents_Event
  {
    event _IOfficeAddinMenuEvents_OnLoadImagesEventHandler OnLoadImages;
  }
  #endregion

  #region CoClass Interfaces
  /// <summary>
  /// Coclass interface of OfficeAddinClass: IOfficeAddin with both event sources.
  /// </summary>
  [ComImport, Guid("7659D341-6565-4FB3-A54D-134F7DDF9847"), CoClass(typeof(OfficeAddinClass))]
  public interface OfficeAddin : IOfficeAddin, _IOfficeAddinEvents_Event, _IOfficeAddinMenuEvents_Event
  {
  }

  /// <summary>
  /// Coclass interface of OfficeAddinImplClass: IOfficeAddin with both event sources.
  /// </summary>
  [ComImport, Guid("7659D341-6565-4FB3-A54D-134F7DDF9847"), CoClass(typeof(OfficeAddinImplClass))]
  public interface OfficeAddinImpl : IOfficeAddin, _IOfficeAddinEvents_Event, _IOfficeAddinMenuEvents_Event
  {
  }
  #endregion

  #region CoClass Events
  /// <summary>
  /// The events of both source interfaces on the coclasses, forwarded by the runtime like their
  /// methods.
  /// </summary>
  public partial class OfficeAddinImplClass
  {
    public virtual extern event _IOfficeAddinEvents_OnCoiButtonClickedEventHandler OnCoiButtonClicked;
    public virtual extern event _IOfficeAddinEvents_OnRepurposedCommandEventHandler OnRepurposedCommand;
    public virtual extern event _IOfficeAddinEvents_OnWordCommandEventEventHandler OnWordCommandEvent;
    public virtual extern event _IOfficeAddinMenuEvents_OnLoadImagesEventHandler OnLoadImages;
  }

  public partial class OfficeAddinClass
  {
    public virtual event _IOfficeAddinEvents_OnCoiButtonClickedEventHandler OnCoiButtonClicked;
    public virtual event _IOfficeAddinEvents_OnRepurposedCommandEventHandler OnRepurposedCommand;
    public virtual event _IOfficeAddinEvents_OnWordCommandEventEventHandler OnWordCommandEvent;
    public virtual event _IOfficeAddinMenuEvents_OnLoadImagesEventHandler OnLoadImages;
  }
  #endregion
}
