/*
 * Arguments for formula list requests: a search string, string-valued search, display and insert
 * modes, favorite and source filters, library lists and paging. The Set...Enum methods store the
 * constants declared at the top, though the mode properties can also be set directly. Both
 * constructors start at offset 0 with limit 50, list display, EqFds insert mode and a Search log
 * type; NextPage advances the offset.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
  public class FormulaListServiceArgs : ServiceArgsBase
  {
    internal const string CommaDelimitedFormulas = "CommaDelimitedFormulas";
    internal const string SearchTerm = "SearchTerm";
    internal const string CustomListing = "CustomListing";

    internal const string List = "List";
    internal const string CategoryDisplayModeString = "Category";
    internal const string Source = "Source";
    internal const string Type = "Type";

    internal const string EqFds = "EqFds";
    internal const string DataDownloading = "DataDownloading";
    internal const string Screening = "Screening";
    /// <summary>
    /// PowerPointAF and WordAF hold the same string, so once stored those two insert modes cannot
    /// be told apart.
    /// </summary>
    internal const string PowerPointAF = "ActiveField";
    internal const string WordAF = "ActiveField";

    public string SearchString { get; set; }

    /// <summary>
    /// Query and All share SearchTerm's value and RecentlyUsed shares CommaDelimitedFormulas's, so
    /// they take the same branches; SearchTerm itself and any undefined value reach the default.
    /// </summary>
    public void SetSearchModeEnum(SearchModeEnum modeEnum)
    {
      switch (modeEnum)
      {
        case SearchModeEnum.CommaDelimitedFormulas: SearchMode = CommaDelimitedFormulas; break;
        case SearchModeEnum.CustomListing: SearchMode = CustomListing; break;
        default: SearchMode = SearchTerm; break;
      }
    }

    /// <summary>
    /// Every defined value has its own branch; only an undefined cast value such as
    /// (DisplayModeEnum)9 reaches the default and gets List.
    /// </summary>
    public void SetDisplayModeEnum(DisplayModeEnum displayModeEnum)
    {
      switch (displayModeEnum)
      {
        case DisplayModeEnum.List: DisplayMode = List; break;
        case DisplayModeEnum.Category: DisplayMode = CategoryDisplayModeString; break;
        case DisplayModeEnum.Source: DisplayMode = Source; break;
        case DisplayModeEnum.Type: DisplayMode = Type; break;
        default: DisplayMode = List; break;
      }
    }

    public void SetInsertModeEnum(InsertModeEnum modeEnum)
    {
      InsertMode = ConvertInsertModeEnumToString(modeEnum);
    }

    /// <summary>
    /// Library, LibraryScreening and any undefined value give an empty string; aliases map through
    /// their targets, so FqlPublic gives DataDownloading and ExcelActiveField gives ActiveField.
    /// </summary>
    private static string ConvertInsertModeEnumToString(InsertModeEnum modeEnum)
    {
      switch (modeEnum)
      {
        case InsertModeEnum.EqFds: return EqFds;
        case InsertModeEnum.DataDownloading: return DataDownloading;
        case InsertModeEnum.Screening: return Screening;
        case InsertModeEnum.PowerPointAF: return PowerPointAF;
        case InsertModeEnum.WordAF: return WordAF;
        default: return "";
      }
    }

    /// <summary>
    /// Compares stored strings, not enums: after SetInsertModeEnum(PowerPointAF), checks for
    /// WordAF, ActiveField or ExcelActiveField are true too, and Library matches LibraryScreening
    /// since both map to an empty string.
    /// </summary>
    public bool CheckInsertModeEnum(InsertModeEnum modeEnum)
    {
      return InsertMode == ConvertInsertModeEnumToString(modeEnum);
    }

    public string SearchMode { get; set; }
    public string DisplayMode { get; set; }
    public string InsertMode { get; set; }
    public bool BelrevoRecommended { get; set; }
    public bool PersonalFavorite { get; set; }
    public bool ClientFavorite { get; set; }
    public string TopFormulaGroup { get; set; }
    public bool AllSources { get; set; }
    public bool NoSources { get; set; }
    public List<string> Libraries { get; set; }
    public List<string> ExcludeLibraries { get; set; }
    public int Limit { get; set; }
    public int Start { get; set; }
    public string LogType { get; set; }

    public enum SearchModeEnum
    {
      SearchTerm,
      CommaDelimitedFormulas,
      CustomListing, 
      // The insert pane's names: a search, the recently used formulas (a list of names), all
      // formulas of a library (an empty search).
      Query = SearchTerm,
      RecentlyUsed = CommaDelimitedFormulas,
      All = SearchTerm,
    }

    public enum DisplayModeEnum
    {
      List,
      Category,
      Source,
      Type,
    }

    public enum InsertModeEnum
    {
      EqFds,
      DataDownloading,
      Screening,
      PowerPointAF,
      WordAF,
      // The user's library of saved formulas, and its screening part: no insert mode is sent.
      Library,
      LibraryScreening,
      // The insert pane's names of the modes.
      Fql = EqFds,
      FqlPublic = DataDownloading,
      ActiveField = PowerPointAF,
      ExcelActiveField = WordAF,
    }

    /// <summary>
    /// Creates fresh empty library lists, turns every favorite and source flag off and sets an
    /// empty top formula group.
    /// </summary>
    public FormulaListServiceArgs(string searchString) : base(ServiceVersion.TaskPaneService)
    {
      SearchString = searchString;
      Libraries = new List<string>();
      ExcludeLibraries = new List<string>();

      BelrevoRecommended = false;
      PersonalFavorite = false;
      ClientFavorite = false;
      TopFormulaGroup = "";
      AllSources = false;
      NoSources = false;
      SearchMode = SearchTerm;
      DisplayMode = List;
      InsertMode = EqFds;
      Limit = 50;
      Start = 0;
      LogType = "Search";
    }

    /// <summary>
    /// Keeps the caller's library lists by reference, so later edits to them change the request and
    /// a null list stays null; PersonalFavorite and ClientFavorite are not set and keep false.
    /// </summary>
    public FormulaListServiceArgs(
        string searchString,
        bool allSources,
        bool noSources,
        List<string> libraries,
        List<string> excludeLibraries,
        bool belrevoRecommended,
        string topFormulaGroup) : base(ServiceVersion.TaskPaneService)
    {
      SearchString = searchString;
      Libraries = libraries;
      ExcludeLibraries = excludeLibraries;
      BelrevoRecommended = belrevoRecommended;
      TopFormulaGroup = topFormulaGroup;
      AllSources = allSources;
      NoSources = noSources;
      SearchMode = SearchTerm;
      DisplayMode = List;
      InsertMode = EqFds;
      Limit = 50;
      Start = 0;
      LogType = "Search";
    }

    /// <summary>
    /// Adds advance to Start with no bounds check and switches LogType to NextPage; with the
    /// default limit, Start 0 becomes 50 after NextPage(50) and 100 after a second call.
    /// </summary>
    public void NextPage(int advance)
    {
      Start += advance;
      LogType = "NextPage";
    }
  }
}
