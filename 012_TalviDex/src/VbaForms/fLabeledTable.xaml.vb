' A WPF dialog collects options for labelling a table in an Excel selection and then applies them
' to the worksheet. InitializeDialog must be called first, since the Wks property and the OK
' handler read the ranges it stores. The checkbox Click handlers keep the options consistent with
' one another. QAbtnOK_Click turns Excel events off, merges and trims header and label cells, and
' builds header and formula strings for SetupLabeledTable. It then either launches a measure step
' or formats column headings, and restores the saved events state in its Finally block.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports EvtaTra.UIControls.VBCompatibleControls
Imports Microsoft.Office.Interop

Namespace VbaForms

Partial Public Class fLabeledTable
    Inherits CompatibleWindow

    
    Private Const EPSILON As Single = 0.00001
    ''' <summary>
    ''' Rounds half away from zero for both signs. For example, 2.345 with two digits gives
    ''' Int(234.5 + 0.5) / 100 = 2.35, and -2.345 gives Fix(-234.5 - 0.5) / 100 = -2.35. Zero takes
    ''' the Else branch, where Fix(-0.5) yields 0.
    ''' </summary>
    Private Function VB6_Round(ByVal dValue As Double, Optional ByVal iDigits As Integer = 0) As Double
        Dim dCoef As Double
        dCoef = 10 ^ iDigits
        If dValue > 0 Then
            VB6_Round = Int((dValue * dCoef) + 0.5) / dCoef
        Else
            VB6_Round = Fix((dValue * dCoef) - 0.5) / dCoef
        End If
    End Function
    ''' <summary>
    ''' The whole user selection, which also fixes the worksheet through Wks. Its cell count divided
    ''' by gLabel1Cell's count sets how many rows or columns the label and header ranges extend.
    ''' </summary>
    Private gFullSel As Excel.Range
    Private gLabel1Cell As Excel.Range
    Private gLabel2Cell As Excel.Range
    ''' <summary>
    ''' Iterated with a Range loop variable, so every item must be an Excel.Range.
    ''' </summary>
    Private gSumRanges As Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Holds Application.EnableEvents as it was before OK. It is restored in Finally and also
    ''' passed to FormatLabeledTable.
    ''' </summary>
    Private gEvents As Boolean
    ''' <summary>
    ''' True only when the two label cells differ in both row and column. For example, B3 and C5
    ''' give True, while B3 and B5 give False.
    ''' </summary>
    Private gAllowMultipleHeaders As Boolean
    
    ''' <summary>
    ''' Reading this before InitializeDialog fails, because gFullSel is still Nothing.
    ''' </summary>
    Private ReadOnly Property Wks As Excel.Worksheet
        Get
            Return gFullSel.Worksheet
        End Get
    End Property
    
    ''' <summary>
    ''' The OK handler reads the row and column of both label cells, so both must be supplied before
    ''' OK is pressed. gSumRanges is only enumerated when gAllowMultipleHeaders is true.
    ''' </summary>
    Public Sub InitializeDialog(pFullSel As Excel.Range, Optional pLabel1Cell As Excel.Range = Nothing, Optional pLabel2Cell As Excel.Range = Nothing, Optional pSumRanges As Microsoft.VisualBasic.Collection = Nothing)
        gFullSel = pFullSel
        gLabel1Cell = pLabel1Cell
        gLabel2Cell = pLabel2Cell
        gSumRanges = pSumRanges
    End Sub
    ''' <summary>
    ''' Label1 and Label2 exclude each other. Clearing either one also clears FormatSums, because
    ''' FormatSums requires one of them to be checked.
    ''' </summary>
    Public Sub QAchkboxLabel1_Click() Handles QAchkboxLabel1.Click
        
        If Me.QAchkboxLabel1.IsChecked Then
            Call Me.QAchkboxLabel2.SetIsChecked(False)
        Else
            Call Me.QAchkboxFormatSums.SetIsChecked(False)
        End If
        
    End Sub
    
    Public Sub QAchkboxLabel2_Click() Handles QAchkboxLabel2.Click
        
        If Me.QAchkboxLabel2.IsChecked Then
            Call Me.QAchkboxLabel1.SetIsChecked(False)
        Else
            Call Me.QAchkboxFormatSums.SetIsChecked(False)
        End If
        
    End Sub
    
    ''' <summary>
    ''' Runs on Closed whatever the handler name says, so every close writes these eight settings,
    ''' including the close made by QAbtnOK_Click.
    ''' </summary>
    Private Sub UserForm_QueryClose() Handles MyBase.Closed
        
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Label1", Me.QAchkboxLabel1.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Label2", Me.QAchkboxLabel2.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Labels_tcol", Me.QAchkboxColumnLabels.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Labels_lcol", Me.QAchkboxRowLabels.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_FormatNumbers_Decimals", Me.QAchkboxDecimalPlaces.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Decimals", Me.QAcmbDecimalPlaces.SelectedIndex, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Currency", Me.QAchkboxCurrency.IsChecked, WriteImmediate:=True)
        Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Sums", Me.QAchkboxFormatSums.IsChecked, WriteImmediate:=True)
        
    End Sub

    
    ''' <summary>
    ''' Label1, Label2 and FormatSums depend on column labels, because FormatSums forces column
    ''' labels on, so turning column labels off clears all three.
    ''' </summary>
    Public Sub QAchkboxColumnLabels_Click() Handles QAchkboxColumnLabels.Click
        
        If Not Me.QAchkboxColumnLabels.IsChecked Then
            Call Me.QAchkboxLabel1.SetIsChecked(False)
            Call Me.QAchkboxLabel2.SetIsChecked(False)
            Call Me.QAchkboxFormatSums.SetIsChecked(False)
        End If
        
    End Sub
    
    Public Sub QAchkboxRowLabels_Click() Handles QAchkboxRowLabels.Click
        
        If Not Me.QAchkboxRowLabels.IsChecked Then
            Call Me.QAchkboxFormatSums.SetIsChecked(False)
        End If
        
    End Sub
    
    
    ''' <summary>
    ''' The decimal-places combo is usable only while its checkbox is checked.
    ''' </summary>
    Public Sub QAchkboxDecimalPlaces_Click() Handles QAchkboxDecimalPlaces.Click
        
        Me.QAcmbDecimalPlaces.IsEnabled = Me.QAchkboxDecimalPlaces.IsChecked
        
    End Sub
    

    
    ''' <summary>
    ''' Checking FormatSums forces column labels on and makes sure one label option is set, choosing
    ''' Label1 when neither is checked.
    ''' </summary>
    Public Sub QAchkboxFormatSums_Click() Handles QAchkboxFormatSums.Click
        
        If Me.QAchkboxFormatSums.IsChecked Then
            If Not Me.QAchkboxColumnLabels.IsChecked Then
                Call Me.QAchkboxColumnLabels.SetIsChecked(True)
            End If
            
            If Me.QAchkboxLabel1.IsChecked Or Me.QAchkboxLabel2.IsChecked Then
                If Not Me.QAchkboxColumnLabels.IsChecked Then
                    Call Me.QAchkboxColumnLabels.SetIsChecked(True)
                End If
            Else
                Call Me.QAchkboxLabel1.SetIsChecked(True)
            End If
        End If
        
    End Sub
    
    Public Sub QAbtnOK_Click() Handles QAbtnOK.Click
        
        ' Events are saved and disabled so the many sheet edits below do not fire workbook event
        ' handlers. Finally puts back the saved value on every exit path.
        gEvents = ActiveWorkbook.Application.EnableEvents
        ActiveWorkbook.Application.EnableEvents = False
        Try
        Dim tAddr As String
        Dim tColRng As Excel.Range
        Dim tRowRng As Excel.Range
        
        Dim tFormulaText As String
        Dim tColumnHeaderText As String
        Dim tRowHeaderText As String
        Dim tNumColumns As Integer
        Dim tNumRows As Integer
        Dim tStartCell As Excel.Range
        Dim tHitZero As Boolean
        
        gAllowMultipleHeaders = (gLabel1Cell.Row <> gLabel2Cell.Row) And (gLabel1Cell.Column <> gLabel2Cell.Column)
        
        If Me.QAchkboxLabel1.IsChecked Then
            ' n = gFullSel.Count \ gLabel1Cell.Count, using integer division. For a 12-cell
            ' selection and a single label cell at B3, this spans B3 down to B15, which is 13
            ' cells, and the next line spans B3 across to N3.
            tColRng = Wks.Range(gLabel1Cell, gLabel1Cell.Offset(gFullSel.Count \ gLabel1Cell.Count))
            tRowRng = Wks.Range(gLabel1Cell, gLabel1Cell.Offset(, gFullSel.Count \ gLabel1Cell.Count))
        End If
        
        ' Label2 is added to the column-label range when it lies outside the selection's first
        ' column, and otherwise to the row-label range. Union joins it with any Label1 range
        ' already built.
        If Me.QAchkboxLabel2.IsChecked And (gLabel2Cell.Column <> gFullSel.Column) Then
            If tColRng Is Nothing Then tColRng = gLabel2Cell Else tColRng = Wks.Application.Union(tColRng, gLabel2Cell)
        ElseIf Me.QAchkboxLabel2.IsChecked And gLabel2Cell.Column = gFullSel.Column Then
            If tRowRng Is Nothing Then tRowRng = gLabel2Cell Else tRowRng = Wks.Application.Union(tRowRng, gLabel2Cell)
        End If
        
        tFormulaText = ""
        tHitZero = False
        
        If Me.QAchkboxColumnLabels.IsChecked Then
            ' Merges the row directly above the label cell across the same n + 1 columns and
            ' centres it, so it can serve as the column header.
            Call Wks.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).Merge(True)
            Wks.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).HorizontalAlignment = Excel.Constants.xlCenter
        End If
      
        Dim tCell As Excel.Range
        
        If Me.QAchkboxRowLabels.IsChecked Then
            ' Walks the n cells in the column to the left of the label cell, for example A3 to A14
            ' when n is 12. It strips trailing spaces from text values.
            For Each tCell In Wks.Range(gLabel1Cell.Offset(0, -1), gLabel1Cell.Offset(gFullSel.Count \ gLabel1Cell.Count - 1, -1))
                If Not IsNothing(tCell) Then
                    If TypeOf tCell.Value Is String Then
                        tCell.Value = RTrim(tCell.Value)
                    End If
                    tAddr = AddLetterArray(tCell.Address(RowAbsolute:=False, ColumnAbsolute:=False))
                    ' The first address without "$" is appended after a "|". After that, tHitZero
                    ' stays true, so each later cell overwrites the text with "=$A", the active
                    ' row, "|" and its own address, and only the last cell's address survives.
                    If tHitZero Or tAddr.Contains("$") Then
                        tFormulaText = "=$A" + ActiveCell.Row.ToString() + "|" + tAddr
                    Else
                        tFormulaText = tFormulaText + "|" + tAddr
                        tHitZero = True
                    End If
                End If
            Next
        End If
        
        tColumnHeaderText = ""
        tRowHeaderText = ""
        tFormulaText = tFormulaText.SubSt("|", "")
        If gAllowMultipleHeaders Then
            ' Trailing spaces are trimmed from text-valued sum cells only when multiple headers
            ' apply, because only then is their text concatenated into the column header.
            For Each tCell In gSumRanges
                If ((Not IsNothing(tCell.Value)) And (Not IsEmpty(tCell.Value))) Then
                    If GetType(String).Equals(tCell.Value.GetType()) Then
                        tCell.Value = RTrim(tCell.Value)
                    End If
                End If
            Next
        End If
        
        If Me.QAchkboxColumnLabels.IsChecked Then
            'Check each cell, if blank in execute a merge and center so that all the cells behaive as expected
            For Each tCell In Wks.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count))
                ' An empty cell compares equal to "" under VB object comparison. So any blank in
                ' the header row triggers one more merge and centre, and Exit For stops after the
                ' first blank.
                If (tCell.Value = "") Then
                    Call Wks.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).Merge(True)
                    Wks.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).HorizontalAlignment = Excel.Constants.xlCenter
                    Exit For
                End If
            Next
                
            tColumnHeaderText = tColRng.Text
            If gAllowMultipleHeaders Then
                tColumnHeaderText = ""
                ' With multiple headers, the column header becomes the displayed text of the
                ' gSumRanges cells joined in collection order.
                For Each tCell In gSumRanges
                    tColumnHeaderText = tColumnHeaderText + tCell.Text
                Next
            End If
        End If
        If Me.QAchkboxRowLabels.IsChecked Then
            tRowHeaderText = tRowRng.Text
            If gAllowMultipleHeaders Then
                tRowHeaderText = ""
                ' With multiple headers, the row header joins the displayed text of the n + 1
                ' cells from the label cell downward.
                For Each tCell In Wks.Range(gLabel1Cell, gLabel1Cell.Offset(gFullSel.Count \ gLabel1Cell.Count))
                    tRowHeaderText = tRowHeaderText + tCell.Text
                Next
            End If
        End If
        
        tNumColumns = gLabel1Cell.Count
        tNumRows = gLabel1Cell.Count
        
        Call DMVBUI.mvbuiLabeledTable_NET.SetupLabeledTable(Me.QAchkboxColumnLabels.IsChecked, Me.QAchkboxRowLabels.IsChecked, tColumnHeaderText, tRowHeaderText, tFormulaText, tNumColumns, tNumRows, gFullSel.Worksheet.Name)
        
        ' Post-processing runs only when at least one option is checked. Otherwise control falls
        ' through to the column-heading formatter.
        If Me.QAchkboxDecimalPlaces.IsChecked Or Me.QAchkboxColumnLabels.IsChecked Or Me.QAchkboxRowLabels.IsChecked Or Me.QAchkboxLabel1.IsChecked Or Me.QAchkboxLabel2.IsChecked Then
            tStartCell = gFullSel.Worksheet.Parent.Application.ActiveCell
            If Me.QAchkboxColumnLabels.IsChecked Then
                ' The gLabel1Cell addresses are applied on the active cell's worksheet, which is
                ' not necessarily Wks.
                tStartCell.Worksheet.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).Merge(True)
                tStartCell.Worksheet.Range(gLabel1Cell.Offset(-1, 0), gLabel1Cell.Offset(-1, gFullSel.Count \ gLabel1Cell.Count)).HorizontalAlignment = Excel.Constants.xlCenter
            End If
            
            If Me.QAchkboxDecimalPlaces.IsChecked Then Call DMVBUI.mvbuiLabeledTable_NET.FormatLabeledTable(Me.QAchkboxDecimalPlaces.IsChecked, Me.QAcmbDecimalPlaces.SelectedIndex, gEvents)
            
            ' Saves the same keys that the Closed handler writes, before the dialog is closed.
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Label1", Me.QAchkboxLabel1.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Label2", Me.QAchkboxLabel2.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Labels_tcol", Me.QAchkboxColumnLabels.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Labels_lcol", Me.QAchkboxRowLabels.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_FormatNumbers_Decimals", Me.QAchkboxDecimalPlaces.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Decimals", Me.QAcmbDecimalPlaces.SelectedIndex, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Currency", Me.QAchkboxCurrency.IsChecked, WriteImmediate:=True)
            Call TalviDex.g_PublicParams.SavePublicSetting("PT_Format_Sums", Me.QAchkboxFormatSums.IsChecked, WriteImmediate:=True)
            
            ' When a label option is checked, the dialog closes and LaunchMeasure runs. This skips
            ' the heading formatter and the NoChangeWorksheetName macro, and Finally still
            ' restores events.
            If Me.QAchkboxLabel1.IsChecked Or Me.QAchkboxLabel2.IsChecked Then
                Me.Close()
                Call TalviDex.mdlNoopFunctions.LaunchMeasure()
                Exit Sub
            End If
            
        End If
        ' Reached when no option is checked, or when only decimals, column labels or row labels
        ' are checked. It formats the sheet's column headings, closes, and then runs the workbook
        ' macro NoChangeWorksheetName through Application.Run.
        Dim FS2YWksFormatter As New FS2YWksFormatterCls
        Call FS2YWksFormatter.ColumnHeadingFormatter(gFullSel.Worksheet.Name)
        Me.Close()
        Call Wks.Parent.Application.Run("NoChangeWorksheetName")
        Finally
        ' Runs on normal completion, on Exit Sub and on exceptions, so Excel's events state is
        ' always returned to the value captured at the start.
        ActiveWorkbook.Application.EnableEvents = gEvents
        End Try
    End Sub
    
End Class
End Namespace
