/*
 * Panel configuration models handled with Json.NET: report classes with titles and flags, entity
 * infos naming their report keys and ID, description and extra fields, reminder and busy status
 * settings, and the panel info that gathers them with a menu config object and typeahead
 * parameters.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Models
{
  /// <summary>
  /// Uses public fields rather than properties; Json.NET reads and writes both by default.
  /// </summary>
  public class OutlookStandardPanelReportClass
  {
    public string Name;
    public string MenuTitle;
    public string TabTitle;
    public string BrowserTitle;
    public bool IsTabAlwaysSelectable;
    public bool RequiresIDWidget;
  }


  public class OutlookStandardPanelEntityInfo
  {
    public const string BlankEntry = "-";

    public string Name { get; set; }

    public List<string> ReportKey { get; set; }

    public List<string> InspectorReportKey { get; set; }

    public string IDFieldName { get; set; }

    public string DescriptionFieldName { get; set; }

    public List<string> ExtraFieldNames { get; set; }

    public List<string> ExtraFieldComposition { get; set; }
  }


  public class OutlookChronosSettings
  {
    public int? Reminder { get; set; }
    public string BusyStatus { get; set; }
  }


  public class OutlookStandardPanelInfo
  {
    public List<OutlookStandardPanelReportClass> ReportClasses { get; set; }

    public List<OutlookStandardPanelEntityInfo> EntityInfoList { get; set; }

    public List<string> TypeaheadParametersList { get; set; }

    public object MenuItemConfig { get; set; }

    public OutlookChronosSettings ChronosSettings { get; set; }

    /// <summary>
    /// Excluded from JSON because it is computed: true only when the typeahead list has at least
    /// one entry, whatever the other lists hold.
    /// </summary>
    [JsonIgnore]
    public bool IsValid { get { return TypeaheadParametersList != null && TypeaheadParametersList.Count > 0; } }

    /// <summary>
    /// Linear, case-sensitive scan returning the first entry whose Name equals name, so with
    /// duplicates the earliest wins; entries with an empty Name are skipped, and null comes back
    /// when the list is null or nothing matches. name must not be null once any entry has a name,
    /// since Equals is called on it.
    /// </summary>
    public OutlookStandardPanelEntityInfo GetEntityInfoByName(string name)
    {
      if (EntityInfoList == null)
        return null;

      foreach (var entityInfo in EntityInfoList)
      {
        if (!string.IsNullOrEmpty(entityInfo.Name) && name.Equals(entityInfo.Name))
          return entityInfo;
      }

      return null;
    }
  }
}
