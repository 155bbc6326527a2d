Imports SDMUtilities

Public Class cUserSettings

  Const gcAttemptNumeric As String = "AttemptNumeric"
  Const gcExportNegative As String = "ExportNegative"
  Const gcLinkTableText As String = "LinkTableText"
  Const gcReplaceTargetOnExport As String = "ReplaceTargetOnExport"
  Const gcExportToOccupiedCellOption As String = "ExportToOccupiedCellOption"
  Const gcMarkKeyWords As String = "MarkKeyWords"
  Const gcKeywordColor As String = "KeywordColor"
  Const gcHighlightColor As String = "HighlightColor"
  Const gcSelectColor As String = "SelectColor"
  Const gcCacheInMarkup As String = "CacheInMarkup"
  Const gcCacheInExcel As String = "CacheInExcel"
  Const gcTableSearches As String = "TableSearches"
  Const gcParagraphSearches As String = "ParagraphSearches"
  'border settings
  Const gcBorderHighlightColor As String = "BorderHighlightColor"
  Const gcBorderHighlightWidth As String = "BorderHighlightWidth"
  Const gcBorderHighlightEnabled As String = "BorderHighlightEnabled"
  Const gcRegHomePage As String = "HomePage"
  Const gcSearchTableWithKeyWords As String = "SearchTableWithKeyWords"
  Const gcSearchParaWithKeyWords As String = "SearchParaWithKeyWords"
  Const gcDefaultBorderHighlightWidth As String = "1px"
  Const gcDefaultBorderHighlightColor As String = "#CCE5BF"

  Private gXLinkOnForWindow As Boolean
  Public Event OnParagraphSearchStrChange(ByVal lStr As String)
  Public Event OnTableSearchStrChange(ByVal lStr As String)
  ''' <summary>
  ''' Shared, so every cUserSettings instance reads and writes the same search objects.
  ''' </summary>
  Private Shared paragraphSearches As cSearch
  Private Shared tableSearches As cSearch

  ''' <summary>
  ''' vSearchesNodeName becomes the value name under the fixed key, so table and paragraph searches
  ''' each need a distinct name.
  ''' </summary>
  Private Sub StoreSearch(ByVal vSearch As cSearch, ByVal vSearchesNodeName As String)
    ' The key path must match the one used when these values are read back, or stored searches are
    ' not found.
    Utilities.SettingsWrapper.Online.SetStringValue("RalroMex/SourceDocumentManager", vSearchesNodeName, vSearch.GetOrString())
  End Sub
End Class
