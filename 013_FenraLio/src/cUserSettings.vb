' Exposes user preferences read from the online settings store under the
' RalroMex/SourceDocumentManager key, each with a fixed default when nothing is stored. It also
' holds the table and paragraph keyword searches in shared fields that are loaded lazily from
' stored pipe-joined strings. Setting a search replaces the shared field, writes its Or terms back
' to the store and raises a change event carrying the new string. XLinkOnForWindow is kept only in
' memory, per instance. RecordTempCacheFile keeps a pipe-separated list of cache file paths
' without duplicates.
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
  ''' <summary>
  ''' Used when no width or color is stored, so the border highlight always has a usable CSS value.
  ''' </summary>
  Const gcDefaultBorderHighlightWidth As String = "1px"
  Const gcDefaultBorderHighlightColor As String = "#CCE5BF"

  ''' <summary>
  ''' Per instance, so two instances can disagree; unlike the other values it is never written to
  ''' the store.
  ''' </summary>
  Private gXLinkOnForWindow As Boolean
  ''' <summary>
  ''' Both events carry the pipe-joined Or terms and are raised only on the instance whose
  ''' SetTableSearch or SetParagraphSearch was called.
  ''' </summary>
  Public Event OnParagraphSearchStrChange(ByVal lStr As String)
  Public Event OnTableSearchStrChange(ByVal lStr As String)
  ''' <summary>
  ''' Shared, so every instance reads the same searches, although the change events fire on only one
  ''' instance.
  ''' </summary>
  Private Shared paragraphSearches As cSearch
  Private Shared tableSearches As cSearch

  Private Sub StoreSearch(ByVal vSearch As cSearch, ByVal vSearchesNodeName As String)
    ' Only the Or terms are stored; Nevers and Name are not kept. An empty Ors writes "". The
    ' literal key matches gcSettingsKey.
    Utilities.SettingsWrapper.Online.SetStringValue("RalroMex/SourceDocumentManager", vSearchesNodeName, vSearch.GetOrString())
  End Sub

  Const gcSettingsKey As String = "RalroMex/SourceDocumentManager"
  Const gcMoveDownXL As String = "MoveDownXL"
  Const gcSearchImportantTable As String = "SearchImportantTable"
  Const gcTempCacheFiles As String = "TempCacheFiles"

  ''' <summary>Whether the page's links to Excel are on for this browser window (not stored).</summary>
  Public Property XLinkOnForWindow() As Boolean
    Get
      Return gXLinkOnForWindow
    End Get
    Set(ByVal vIsOn As Boolean)
      gXLinkOnForWindow = vIsOn
    End Set
  End Property

  Public ReadOnly Property AttemptNumeric() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcAttemptNumeric, True)
    End Get
  End Property

  Public ReadOnly Property ExportNegative() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcExportNegative, True)
    End Get
  End Property

  Public ReadOnly Property ReplaceTargetOnExport() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcReplaceTargetOnExport, False)
    End Get
  End Property

  ''' <summary>After a value is sent, Excel's selection moves down one cell.</summary>
  Public ReadOnly Property MoveDownXL() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcMoveDownXL, True)
    End Get
  End Property

  ''' <summary>Table searches skip tables that the search terms do not mark as important.</summary>
  Public ReadOnly Property SearchImportantTable() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcSearchImportantTable, False)
    End Get
  End Property

  ''' <summary>The table search terms in use, read from the stored searches on first use.</summary>
  Public Shared Property ActiveTableSearch() As cSearch
    Get
      ' Assigning Nothing through the setter makes the next read reload from the store.
      If tableSearches Is Nothing Then tableSearches = LoadSearch(gcTableSearches)
      Return tableSearches
    End Get
    Set(ByVal vSearch As cSearch)
      tableSearches = vSearch
    End Set
  End Property

  Public Shared Property ActiveParagraphSearch() As cSearch
    Get
      If paragraphSearches Is Nothing Then paragraphSearches = LoadSearch(gcParagraphSearches)
      Return paragraphSearches
    End Get
    Set(ByVal vSearch As cSearch)
      paragraphSearches = vSearch
    End Set
  End Property

  Private Shared Function LoadSearch(ByVal vSearchesNodeName As String) As cSearch
    ' The node name doubles as the search's Name.
    Dim lSearch As New cSearch With {.Name = vSearchesNodeName}
    ' A stored "a|b" gives Ors {"a","b"}; an empty or missing value leaves Ors as Nothing.
    lSearch.SetOrString(Utilities.SettingsWrapper.Online.GetStringValue(gcSettingsKey, vSearchesNodeName, ""))
    Return lSearch
  End Function

  ''' <summary>Stores the table search terms and tells the listeners.</summary>
  Public Sub SetTableSearch(ByVal vSearch As cSearch)
    ' The order is shared field, then store, then event. A Nothing search throws in StoreSearch
    ' after the shared field has already been replaced.
    ActiveTableSearch = vSearch
    StoreSearch(vSearch, gcTableSearches)
    RaiseEvent OnTableSearchStrChange(vSearch.GetOrString())
  End Sub

  Public Sub SetParagraphSearch(ByVal vSearch As cSearch)
    ActiveParagraphSearch = vSearch
    StoreSearch(vSearch, gcParagraphSearches)
    RaiseEvent OnParagraphSearchStrChange(vSearch.GetOrString())
  End Sub

  ''' <summary>Remembers a cache file written for a page, so it can be removed later.</summary>
  Public Sub RecordTempCacheFile(ByVal vFullName As String)
    ' Example: with "a.htm" stored, adding "b.htm" stores "a.htm|b.htm", while adding "a.htm"
    ' again leaves the list unchanged.
    Dim lFiles = Utilities.SettingsWrapper.Online.GetStringValue(gcSettingsKey, gcTempCacheFiles, "")
    ' Exact, case-sensitive match against each stored path. Split of an empty list gives one empty
    ' element, so an empty name is never added.
    If Array.IndexOf(Split(lFiles, "|"), vFullName) >= 0 Then Exit Sub
    Utilities.SettingsWrapper.Online.SetStringValue(gcSettingsKey, gcTempCacheFiles, If(lFiles = "", vFullName, lFiles & "|" & vFullName))
  End Sub

  Public ReadOnly Property BorderHighlightEnabled() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcBorderHighlightEnabled, True)
    End Get
  End Property

  Public ReadOnly Property BorderHighlightWidth() As String
    Get
      Return Utilities.SettingsWrapper.Online.GetStringValue(gcSettingsKey, gcBorderHighlightWidth, gcDefaultBorderHighlightWidth)
    End Get
  End Property

  Public ReadOnly Property BorderHighlightColor() As String
    Get
      Return Utilities.SettingsWrapper.Online.GetStringValue(gcSettingsKey, gcBorderHighlightColor, gcDefaultBorderHighlightColor)
    End Get
  End Property

  Public ReadOnly Property HomepageUrl() As String
    Get
      Return Utilities.SettingsWrapper.Online.GetStringValue(gcSettingsKey, gcRegHomePage, "")
    End Get
  End Property

  ''' <summary>A table's text (not only its numbers) can be linked.</summary>
  Public ReadOnly Property LinkTableText() As Boolean
    Get
      Return Utilities.SettingsWrapper.Online.GetBooleanValue(gcSettingsKey, gcLinkTableText, False)
    End Get
  End Property
End Class
