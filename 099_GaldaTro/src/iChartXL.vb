Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

Public Class iChartXL
    ''' <summary>
    ''' A chart sheet's parent is its Workbook, and an embedded chart's parent is its ChartObject;
    ''' any other parent yields Unknown.
    ''' </summary>
    Public Shared Function GetChartType(vChart As Excel.Chart) As ChartType
        If vChart Is Nothing Then
            Throw New ArgumentNullException("Cannot check for chart type when chart is nothing")
        End If

        If TypeOf vChart.Parent Is Excel.Workbook Then
            Return ChartType.ChartAsSheet
        ElseIf TypeOf vChart.Parent Is Excel.ChartObject Then
            Return ChartType.ChartAsObject
        End If

        ' If we got this far, then we found an unknown type,
        ' just return Unknown and log what the parent was
        Logger.LogError("Failed to get chart's type due to unsupported parent type: " & TypeName(vChart.Parent), 4)
        Return ChartType.Unknown
    End Function

    ''' <summary>
    ''' Never throws: any error is logged and reported as "not grouped".
    ''' </summary>
    Public Shared Function IsChartPartOfAGroup(vChart As Excel.Chart) As Boolean
        Try
            Dim groupShape As Excel.Shape = Nothing
            Return TryGetParentGroupFromChart(vChart, groupShape)
        Catch ex As Exception
            'We do not want to break any functionality here. This function is specifically for BUG issue # 34051 - Change in XL2007 - DealMaker chart being grouped with another chart with AutoSend turned on
            Logger.LogError(ex)
            Return False
        End Try
    End Function

    Public Shared Function TryGetParentGroupFromChart(activeChart As Excel.Chart, <Out()> ByRef rGroupShape As Excel.Shape) As Boolean
        Try
            ' For a chart sheet the parent is not a ChartObject. The cast then throws, and the
            ' error is logged and reported as False with no group shape.
            Dim chartObj As Excel.ChartObject = DirectCast(activeChart.Parent, Excel.ChartObject)
            Dim objectShape As Excel.Shape = chartObj.ShapeRange.Item(1)
            rGroupShape = SafeXLCalls.TryGetParentGroup(objectShape)
            Return (rGroupShape IsNot Nothing)
        Catch ex As Exception
            Logger.LogError(ex)
            rGroupShape = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A chart can be sent to vTargetApp when one chart is active and it is not part of a group
    ''' (the group is sent instead); otherwise the user is told and the result is False.
    ''' </summary>
    Public Shared Function IsSelectionValid(ByVal vTargetApp As String) As Boolean
        Dim vChart As Excel.Chart = mDOM.HostApp.ActiveChart
        If vChart Is Nothing Then
            DMVBLibB.iScreen.DMMsgBox("", "Please select a chart to send to " & vTargetApp & ".", MsgBoxStyle.OkOnly, "", Nothing, 0UI)
            Return False
        End If
        If IsChartPartOfAGroup(vChart) Then
            DMVBLibB.iScreen.DMMsgBox("", "The selected chart is part of a group. Please select the group to send it to " & vTargetApp & ".", MsgBoxStyle.OkOnly, "", Nothing, 0UI)
            Return False
        End If
        Return True
    End Function
End Class
