' Window that shows a document definition: the constructor that takes one passes it to Init, which
' fills the text fields, the document class list and the period pickers from it.
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra
Imports System.Windows

Partial Public Class fDocDefinition
    Inherits CompatibleWindow

    Private Const gcDelimHKLM As String = "`"
    Private Const gcRegDocClasses As String = "DocClasses"
    ''' <summary>
    ''' Default classes joined by the backtick delimiter; Init splits them into the class list.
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


    ''' <summary>
    ''' Shows the definition: its names, the kinds of document (the firm's list, else the usual
    ''' filings and reports), its period (yyyy mm dd of its end, and its months) and description.
    ''' </summary>
    Private Sub Init(ByVal vDocDefn As iDocDefn)
        gDocDefn = vDocDefn
        gDocSize = vDocDefn.DocSize
        QAtxtFriendlyName.Text = vDocDefn.FriendlyName
        QAtxtCompanyName.Text = vDocDefn.CompanyName
        QAtxtDescription.Text = vDocDefn.Description
        For Each docClass In Split(gcDefaultDocClasses, gcDelimHKLM)
            QAcmbDocClass.Items.Add(docClass)
        Next
        QAcmbDocClass.Text = vDocDefn.DocClass
        ' Years run from ten before the current year to one after it, twelve entries in all.
        For y As Integer = Now.Year - 10 To Now.Year + 1
            QAcmbYYYY.Items.Add(CStr(y))
        Next
        For m As Integer = 1 To 12
            ' Month and day entries are two-digit, so they match the formatted period end that is
            ' set below.
            QAcmbMM.Items.Add(m.ToString("00"))
            QAcmbMosInPeriod.Items.Add(CStr(m))
        Next
        For d As Integer = 1 To 31
            QAcmbDD.Items.Add(d.ToString("00"))
        Next
        Dim periodEnd As Date
        ' PeriodEnd is parsed with the invariant culture; an empty or unparsable value leaves all
        ' three pickers blank.
        If Date.TryParse(vDocDefn.PeriodEnd, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, periodEnd) Then
            QAcmbYYYY.Text = CStr(periodEnd.Year)
            QAcmbMM.Text = periodEnd.Month.ToString("00")
            QAcmbDD.Text = periodEnd.Day.ToString("00")
        End If
        ' Zero or negative months leave the months picker blank.
        If vDocDefn.MosInPeriod > 0 Then QAcmbMosInPeriod.Text = CStr(vDocDefn.MosInPeriod)
    End Sub
End Class
