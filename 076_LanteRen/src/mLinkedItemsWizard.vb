Option Explicit On

Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' What the Linked Items Wizard (fLinkedItems) and the linked table's properties (fTableProp) do
''' to the document's linked items: the wizard lists each under its link's ID (the list's first
''' column) with its source's name, and acts on the rows selected.
''' </summary>
Friend Module mLinkedItemsWizard

    ''' <summary>The linked items, each under its link's ID.</summary>
    Public Function KeyedLinkObjects(ByVal vItems As iCollection) As iCollection
        Dim lItems As New iCollection
        For Each lItem As cLinkObject In vItems
            lItems.Add(lItem, lItem.LinkID)
        Next
        Return lItems
    End Function

    ''' <summary>The wizard's row of a linked item: its link's ID and its source's name.</summary>
    Public Function ListRow(ByVal vItem As cLinkObject) As String()
        Return New String() {vItem.LinkID, vItem.SrcLM.Friendly}
    End Function

    ''' <summary>The full name of the item's source workbook, where it is looked for.</summary>
    Public Function SourceFullName(ByVal vItem As cLinkObject) As String
        Return IO.Path.Combine(vItem.SrcLM.PathToTry(), vItem.SrcLM.FileName)
    End Function

    ''' <summary>Opens the items' source workbooks in Excel (those not open there yet).</summary>
    Public Sub LoadSources(ByVal vItems As iCollection)
        For Each lItem As cLinkObject In vItems
            mWordLink.SourceRange(lItem.SrcLM)
        Next
    End Sub

    ''' <summary>
    ''' Makes the file the items' source (its name, path and ID); the next update reads them from it.
    ''' </summary>
    Public Sub SetSourceFile(ByVal vItems As iCollection, ByVal vSrcFile As iSrcFile)
        For Each lItem As cLinkObject In vItems
            lItem.SrcLM.FileName = vSrcFile.FileName
            lItem.SrcLM.Path = vSrcFile.PathActive
            lItem.SrcLM.FileUID = vSrcFile.FileUID
        Next
    End Sub

    ''' <summary>Drops the items' links; their tables and texts stay.</summary>
    Public Sub UnlinkItems(ByVal vItems As iCollection)
        For Each lItem As cLinkObject In vItems
            mWordLink.RemoveLink(mDOM.HostApp.ActiveDocument, lItem)
        Next
    End Sub

    ''' <summary>The tables of Word's selection.</summary>
    Public Function SelectedTables() As Collection
        Dim lTables As New Collection
        For Each lTable As Word.Table In mDOM.HostApp.Selection.Tables
            lTables.Add(lTable)
        Next
        Return lTables
    End Function

    ''' <summary>
    ''' Gives each table the rows kept at its top and bottom and whether its rows stand where the
    ''' source is blank; the rest of its skip rule stays.
    ''' </summary>
    Public Sub SaveTableProps(ByVal vTables As Collection, ByVal vStetRowsAtTop As Integer, ByVal vStetRowsAtBottom As Integer, ByVal vStetBlankRows As Boolean)
        Dim lDoc As Word.Document = mDOM.HostApp.ActiveDocument
        For Each lTable As Word.Table In vTables
            Dim lRule As cSkipRule = mWordLink.LoadSkipRule(lDoc, lTable)
            lRule.StetRowsAtTop = vStetRowsAtTop
            lRule.StetRowsAtBottom = vStetRowsAtBottom
            lRule.StetBlankRows = vStetBlankRows
            mWordLink.SaveSkipRule(lDoc, lTable, lRule)
        Next
    End Sub

    ''' <summary>
    ''' The windows' numbered strings, looked up by number in the add-in's string resources; a
    ''' number with none gives "".
    ''' </summary>
    Public Function GetLocalResourceString(ByVal vID As Integer) As String
        Try
            Return If(New Resources.ResourceManager("LanteRen.Strings", GetType(mLinkedItemsWizard).Assembly).GetString(CStr(vID)), "")
        Catch ex As Resources.MissingManifestResourceException
            Return ""
        End Try
    End Function

End Module
