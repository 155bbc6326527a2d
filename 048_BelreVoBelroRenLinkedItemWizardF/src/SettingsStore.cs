/*
 * Reads and writes integer settings, including ListView column widths keyed by column name, under
 * one per-user registry key through SettingsWrapper. Saving writes each entry. Loading reads each
 * named column and falls back to the supplied default when the stored value is 0.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;

namespace BelreVo.BelroRen.LinkedItemWizardForm {
  using SDMUtilities.Utilities;

  internal static class SettingsStore
  {
    private const string SdmLiwRegistryKey =
      @"HKEY_CURRENT_USER\SOFTWARE\BelreVo\RalroMex\SourceDocumentManager\DMXL\LinkedItemWizardForm";

    internal static void SetInteger(string name, int value)
    {
      SettingsWrapper.Registry.SetIntegerValue(SdmLiwRegistryKey, name, value);
    }

    internal static int GetInteger(string name, int defaultValue)
    {
      return SettingsWrapper.Registry.GetIntegerValue(SdmLiwRegistryKey, name, defaultValue);
    }

    internal static void SaveListViewWidth(Dictionary<string, int> columnWidths)
    {
      // An exception ends the loop and is only logged, so earlier widths stay written and later
      // ones are skipped.
      try
      {
        foreach (var entry in columnWidths)
        {
          SetInteger(entry.Key, entry.Value);
        }
      }
      catch (Exception e)
      {
        Log.Error(e.Message, e);
      }
    }

    internal static Dictionary<string, int> LoadListViewWidth(List<string> columnNames, Dictionary<string, int> defaultWidths)
    {
      var columnsWidth = new Dictionary<string, int>();

      try
      {
        foreach (string columnName in columnNames)
        {
          // A width saved as 0 cannot be told apart from a missing value.
          int columnWidth = GetInteger(columnName, 0);
          if (defaultWidths != null)
          {
            // For example, a stored 0 with a default of 120 gives 120, and a stored 85 gives 85. A
            // null defaultWidths leaves the result empty, and a name missing from it throws, which
            // is caught below.
            columnsWidth[columnName] = (columnWidth == 0) ? defaultWidths[columnName] : columnWidth;
          }
        }
      }
      catch (Exception e)
      {
        Log.Error(e.Message, e);
      }

      return columnsWidth;
    }
  }
}
