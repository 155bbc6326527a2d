Imports DMVBLibB
Imports Microsoft.Office.Interop
Imports EvtaTra.UIControls.VBCompatibleControls

Partial Public Class fExportByName
    Inherits CompatibleWindow


    Public bEventsOn As Boolean


    'these variables to hold the list of name fromats
    Private gTableNames()() As Object
    Private gChartNames()() As Object
    Const gcExcelTables As String = "Excel tables"
    Const gcExcelCharts As String = "Excel charts"
    Const gcPPT As String = "PowerPoint"
    Const gcWord As String = "Word"
    Const gcPicture As String = "Picture"
    Const gcText As String = "Text (single cells only)"
    Const gcWordTable As String = "Word Table"
    Const gcTabbedTable As String = "Tabbed Table"
    Const gcEmbXLS As String = "Excel sheet"
    Const gcEmbXLC As String = "Excel chart"
    Const gcMSGraph As String = "MSGraph chart"

    Public Sub New(vOwnerHandler As IntPtr)
        ' The owner handle goes to the base window before any of this window's controls are
        ' created.
        MyBase.New(vOwnerHandler)
        InitializeComponent()

        ' Init must follow InitializeComponent, because the controls named in the XAML are
        ' only created there.
        Init()
    End Sub
End Class
