Imports DMVBLibB.iIntl
Imports mDOM = DMUtilitiesB.mDOM

Namespace VbaForms
Partial Public Class fSmartCopy

    Private _isCopyRight As Boolean
    Private IntervalValue As Long

    Private Sub QAtxtInterval_Change() Handles QAtxtInterval.TextChanged
        
      On Error GoTo Oops

      Dim aLong As Long
      Dim outDoubleDummy As Double

      'Allow the user to use intl settings to enter
      'only unsigned integers
      If Not TryLocalStringToNumeric(QAtxtInterval.Value,
             outDoubleDummy) Then
              ' Unparsable text counts as negative and clamps to 0.
              aLong = -1
      Else
         aLong = CLng(outDoubleDummy)
      End If

      If (aLong < 0) Then
         IntervalValue = 0
      ElseIf (aLong > 254) Then
         IntervalValue = 254
      Else
         IntervalValue = aLong
         ' In-range input stays as typed; only unparsable or clamped input is rewritten below.
         Exit Sub
      End If
      ' Setting the text re-raises TextChanged; the clamped value is in range, so that pass exits
      ' early.
      QAtxtInterval.Value = CStr(IntervalValue)
      'restore range
      QAtxtInterval.SelStart = 0
      QAtxtInterval.SelLength = Len(QAtxtInterval.Text)

      Exit Sub
Oops:
      ' On errors such as CLng overflow, the last accepted interval is restored.
      QAtxtInterval.Value = CStr(IntervalValue)
      QAtxtInterval.SelStart = 0
      QAtxtInterval.SelLength = Len(QAtxtInterval.Text)

   End sub

    Sub New(copyRight As Boolean)
        MyBase.new(mDOM.ExcelHandle)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _isCopyRight = copyRight
        InitializeFields()
    End Sub
End Class
End Namespace
