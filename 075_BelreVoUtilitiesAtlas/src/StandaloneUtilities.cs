/*
 * Answers environment questions about the current user. The standalone check creates the
 * environment manager COM object in process and releases it after reading the flag.
 * IsStandaloneOfficeUserForPolling lets COM errors reach the caller, while IsStandaloneOfficeUser
 * logs them and returns false. ShouldUseIdLookup4 combines that result with the "IL4" feature
 * flag.
 */
using System;
using BelreVo.Interop.DataService;
using BelreVo.Interop.Environment;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Atlas
{
  public static class StandaloneUtilities
  {
    public static bool IsStandaloneOfficeUserForPolling()
    {
      var environmentManager = CoCreateInstanceInProc.Create<IEnvironmentManager>(typeof(EnvironmentManagerClass).GUID);
      try
      {
        return environmentManager.IsStandaloneOfficeUser;
      }
      finally
      {
        try
        {
          // FinalReleaseComObject drops the wrapper's references immediately instead of waiting
          // for garbage collection. Errors are swallowed so they cannot replace the returned value
          // or an exception already propagating.
          Marshal.FinalReleaseComObject(environmentManager);
        }
        catch
        {
          // ignored
        }
      }
    }

    public static bool IsStandaloneOfficeUser()
    {
      try
      {
        return IsStandaloneOfficeUserForPolling();
      }
      catch (Exception ex)
      {
        Log.Error(ex);
        return false;
      }
    }

    public static bool GetOnline()
    {
      try
      {
        var ad = new AuthDialogClass();
        return ad.LogOn();
      }
      catch (Exception ex)
      {
        Log.Error(ex);
        return false;
      }
    }

    public static bool ShouldUseIdLookup4()
    {
      try
      {
        // Short-circuit evaluation means the feature flag is read only when the standalone check
        // returns false.
        return IsStandaloneOfficeUser() || AtlasProductValidity.IsAtlasFeatureActive("IL4");
      }
      catch (Exception ex)
      {
        Log.Error(ex);
        return false;
      }
    }
  }
}
