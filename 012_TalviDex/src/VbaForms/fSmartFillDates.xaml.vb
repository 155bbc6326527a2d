Imports System.Windows
Imports System.Globalization
Imports EvtaTra.UIControls.VBCompatibleControls
Imports EvtaTra.Utilities


Namespace VbaForms
Partial Public Class fSmartFillDates
    Inherits CompatibleWindow


#Region "Declarations"

#End Region


    ''' <summary>
    ''' Converts Smart Fill Date dialog combo box input into a Date object
    ''' </summary>
    ''' <param name="dayMonthText">Start/End day or month selection (ex. "December")</param>
    ''' <param name="yearText">Start/End year selection (ex. "2017")</param>
    ''' <returns>Date described by inputs</returns>
    Private Function SmartFillDateSelectionToDateObject(ByVal dayMonthText As String, ByVal yearText As String) As Date
        Try
            Dim DateString As String = $"{dayMonthText} {yearText}"
            Dim DateFormat As String
            ' xlDateOrder 1 means day-month-year, so the day comes before the month name. Any
            ' other value uses the month-first pattern.
            If mDOM.HostApp.International(Microsoft.Office.Interop.Excel.XlApplicationInternational.xlDateOrder) = 1 Then
                DateFormat = "d MMM yyyy"
            Else
                DateFormat = "MMM d yyyy"
            End If
            ' The text must match the pattern exactly and use the current culture's month names,
            ' e.g. "5 Dec 2017" for "d MMM yyyy".
            SmartFillDateSelectionToDateObject = Date.ParseExact(DateString, DateFormat, CultureInfo.CurrentCulture)
        Catch ex As System.Exception
            Logger.LogError($"Error creating date from Smart Fill date selection strings '{dayMonthText}' '{yearText}'", ex)
            ' Nothing here is Date.MinValue, so callers can only detect a failed parse by
            ' comparing with it.
            Return Nothing
        End Try
    End Function

#Region "Properties"
    ''' <summary>
    ''' Start date object of selected dates
    ''' </summary>
    Friend ReadOnly Property SelectedStartDateObject As Date
        Get
            ' The combo text is parsed again on every read; nothing is cached.
            SelectedStartDateObject = SmartFillDateSelectionToDateObject(Me.QAcmbStartMonth.Text, Me.QAcmbStartYear.Text)
        End Get
    End Property

    ''' <summary>
    ''' End date object of selected dates
    ''' </summary>
    Friend ReadOnly Property SelectedEndDateObject As Date
        Get
            SelectedEndDateObject = SmartFillDateSelectionToDateObject(Me.QAcmbEndMonth.Text, Me.QAcmbEndYear.Text)
        End Get
    End Property

#End Region

    Public Sub New()
        MyBase.New(mDOM.ExcelHandle)
        Me.InitializeComponent()

        ' The named controls are only created by InitializeComponent, so it has to run first.
        Me.InitializeFields()
    End Sub

End Class
End Namespace
