' Before a task runs, this temporarily unlinks camera objects (pictures whose formula shows a live
' range) in every open workbook, and relinks them afterwards. The constructor walks each visible
' worksheet and records every picture whose formula resolves to a range, then clears that formula.
' Disposing writes each recorded formula back. Checking a formula means activating its sheet, so
' the constructor saves the active sheet and restores it when the walk ends. Callers are expected
' to wrap the slow work in a Using block around an instance.
Imports System.Collections.Generic
Imports EvtaTra
Imports EvtaTra.Utilities
Imports GaldaTro.HostAppUtils
Imports Microsoft.Office.Interop.Excel


Public Class CameraShapeLinkRestorer
    Inherits DisposableBase

    ''' <summary>
    ''' Holds each unlinked shape with the trimmed formula it had. OnDispose writes exactly these
    ''' entries back.
    ''' </summary>
    Private ReadOnly _shapeLinkInfo As Dictionary(Of Shape, String) = New Dictionary(Of Shape, String)
    ''' <summary>
    ''' Set once per sheet during the walk, so IsFormulaRangeValid knows which sheet to activate
    ''' before resolving an address.
    ''' </summary>
    Private _currentSheet As Worksheet

    Public Sub New()
        ' The walk switches the active sheet while checking formulas, so the sheet active before
        ' it is captured here and reactivated when this block ends.
        Using New ActiveSheetRestorer
            RemoveCameraLinksAndStoreInfo()
        End Using
    End Sub

    Private Sub RemoveCameraLinksAndStoreInfo()
        Try
            For Each workbook As Workbook In HostApp.Workbooks
                For Each sheet As Worksheet In workbook.Worksheets
                    ' Hidden sheets are skipped, so camera shapes on them keep their formulas
                    ' throughout.
                    If sheet.Visible = XlSheetVisibility.xlSheetVisible Then
                        _currentSheet = sheet
                        For Each vShape As Shape In sheet.Shapes
                            If vShape.Type = Microsoft.Office.Core.MsoShapeType.msoPicture Then
                                UnlinkCameraShapeAndStoreOriginalInfo(vShape)
                            End If
                        Next
                    End If
                Next
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub UnlinkCameraShapeAndStoreOriginalInfo(vShape As Shape)
        Try
            Dim cameraFormula As String = vShape.DrawingObject.Formula
            ' A picture with no formula is an ordinary picture and is left alone.
            If String.IsNullOrWhiteSpace(cameraFormula) Then Return
            LogWarningForFirstCameraShapeDetected()

            cameraFormula = cameraFormula.Trim()
            ' The trimmed text is what gets stored and later restored, so surrounding spaces are
            ' dropped on restore.
            If Not IsFormulaRangeValid(cameraFormula) Then Return

            ' The formula is stored before it is cleared, so every cleared shape has an entry that
            ' Dispose can restore.
            _shapeLinkInfo.Add(vShape, cameraFormula)
            vShape.DrawingObject.Formula = ""
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub LogWarningForFirstCameraShapeDetected()
        ' In an instance method, a Static local is kept per instance, so the warning is logged at
        ' most once per restorer.
        Static didLogWarningAboutCameraShapes As Boolean
        If Not didLogWarningAboutCameraShapes Then
            Logger.LogWarning("Detected a picture with a formula (a camera object). The preslink export operation might be slower than usual to account for it/them.")
            didLogWarningAboutCameraShapes = True
        End If
    End Sub

    <DebuggerStepThrough>
    Private Function IsFormulaRangeValid(vFormula As Object) As Boolean
        Try
            ActivateSheetIfNotActivatedPreviously()
            ' An unqualified address resolves against the active sheet, which is why the current
            ' sheet is activated first. Any failure in the lookup returns False, and the shape
            ' then stays linked.
            Dim tempRange As Range = HostApp.Range(vFormula)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ActivateSheetIfNotActivatedPreviously()
        Static lastActivatedSheet As Worksheet
        Try
            ' This is a reference comparison, so a sheet with many pictures is activated only
            ' once, not once per shape.
            If _currentSheet IsNot lastActivatedSheet Then
                lastActivatedSheet = _currentSheet
                _currentSheet.Activate()
            End If
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Sub RestoreShapeFormula(vShape As Shape, vFormula As String)
        Try
            vShape.DrawingObject.Formula = vFormula
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub

    Private Class ActiveSheetRestorer
        Inherits DisposableBase

        Private ReadOnly _sheet As Object

        Public Sub New()
            Try
                _sheet = HostApp.ActiveSheet
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub

        Protected Overrides Sub OnDispose()
            Try
                ' Weird bug: Active sheets tab name may be out of sync. with the actual sheet name.
                ' Re-activate the sheet to make them work together again: the following deactivates gridlines,
                ' headers, etc. when exporting (no repro. cases yet)
                If _sheet IsNot Nothing AndAlso _sheet IsNot HostApp.ActiveSheet Then _sheet.Activate
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Each restore catches its own failure, so one shape that can't be relinked doesn't stop the
    ''' rest.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try
            For Each pair In _shapeLinkInfo
                RestoreShapeFormula(pair.Key, pair.Value)
            Next
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
    End Sub
End Class
