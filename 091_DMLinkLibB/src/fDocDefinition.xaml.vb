Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra
Imports System.Windows

Partial Public Class fDocDefinition
    Inherits CompatibleWindow

    Private Const gcDelimHKLM As String = "`"
    Private Const gcRegDocClasses As String = "DocClasses"
    ''' <summary>
    ''' Names are separated by gcDelimHKLM, a backtick, so no name may contain one.
    ''' </summary>
    Private Const gcDefaultDocClasses As String = "10-Q Filing`10-K Filing`Annual Report`Research Report" & "`Press Release`Comps Spreadsheet`Valuation Spreadsheet"

    Public Canceled As Boolean

    Private gDocDefn As iDocDefn
    Private gDocSize As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByVal vDocDefn As iDocDefn)
        InitializeComponent()
        Call Init(vDocDefn)
    End Sub

End Class
