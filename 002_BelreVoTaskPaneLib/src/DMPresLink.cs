/*
 * Wraps a dispatcher object chosen by the host application's name and forwards linked-slide and
 * linked-item queries to it by late-bound reflection. The constructor picks the dispatcher type
 * and creates an instance of it. Each query method then invokes the method of the same name on
 * that instance, logging any failure and returning null.
 */
namespace BelreVo.TaskPane.Lib
{
  using System;
  using System.Reflection;
  using BelreVo.Utilities.Office;
  using BelreVo.Utilities.Office.PowerPoint.Interfaces;
  using BelreVo.Interop.CoiDirector;
  using BelreVo.Interop.CoiEvent;

  public class DMPresLink : ILinkedItemProvider
  {
    protected object _myObj
    {
      get;
      set;
    }

    protected Type DMCoiCom_DMCoiLib;
    protected Type Target;

    public DMPresLink()
    {
      try
      {
        // For any other host name Target stays null, so CreateInstance throws and is logged;
        // _myObj then stays null and every later query logs an error and returns null.
        switch(Globals.OfficeAppInfo.Name)
        {
          case "Microsoft PowerPoint":
            Target = DMFactory.Factory.DMPresLinkPPTDispatcherTypeInfo();
            break;
          case "Microsoft Word":
            Target = DMFactory.Factory.LanteRenDispatcherTypeInfo();
            break;
        }
        _myObj = Activator.CreateInstance(Target);
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }

    public ILinkedSlide GetLinkedSlideInfo(Object slide)
    {
      try
      {
        object[] ps = { slide };
        return Target.InvokeMember("GetLinkedSlideInfo", BindingFlags.InvokeMethod, null, _myObj, ps) as ILinkedSlide;
      }
      catch(Exception ex)
      {
        TPLogger.Error(ex);
      }

      return null;
    }

    public object GetLinkedItems(object source)
    {
      try
      {
        object[] ps = { source };
        return Target.InvokeMember("GetLinkedItems", BindingFlags.InvokeMethod, null, _myObj, ps);
      }
      catch(Exception ex)
      {
        TPLogger.Error(ex);
      }

      return null;
    }
  }
}
