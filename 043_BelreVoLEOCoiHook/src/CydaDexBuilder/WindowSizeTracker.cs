/*
 * Saves a WPF window's width, height and maximized state as JSON in a registry string setting, and
 * restores them later. Both methods catch, log and swallow exceptions, so a failed save is silent
 * and a failed restore just returns false.
 */
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using System;
using System.Windows;

namespace BelreVo.LEO.CoiHook.CydaDexBuilder
{
  public class WindowSizeTracker
  {
    private const string RegistryPath = "CydaDexBuilder";
    private const string RegistryKey = "WindowSize";

    public static void PersistWindowSize(Window window)
    {
      try
      {
        var settings = JsonConvert.SerializeObject(new WindowSize
        {
          Width = window.Width,
          Height = window.Height,
          Maximized = window.WindowState == WindowState.Maximized
        });
        RegistryHelper.SetRegistryStringSetting(RegistryPath, RegistryKey, settings);
      }
      catch (Exception ex)
      {
        Log.Error(ex);
      }
    }

    public static bool RestoreWindowSize(Window window, IntPtr ownerHandle)
    {
      try
      {
        var settingsString = RegistryHelper.GetRegistryStringSetting(RegistryPath, RegistryKey);
        var settings = JsonConvert.DeserializeObject<WindowSize>(settingsString);

        // If deserialization gives null, the window is left untouched and the method falls through
        // to return false.
        if (settings != null)
        {
          window.Height = settings.Height;
          window.Width = settings.Width;

          // Size is set before maximizing, so the saved size stays as the normal window size.
          if (settings.Maximized)
          {
            window.WindowState = WindowState.Maximized;
          }

          return true; // no need to set the on-screen position of the dialog. It remembers where it was.
        }
      }
      catch (Exception ex)
      {
        Log.Error(ex);
      }

      return false;
    }
  }
}
