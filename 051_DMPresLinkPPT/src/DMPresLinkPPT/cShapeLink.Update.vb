Imports DMVBLibB
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports VBC = DMVBLibB.mConst

Namespace DMPresLinkPPT

    Partial Public Class cShapeLink

        ''' <summary>
        ''' Places the source again as vShapeType where the shape is (UpdateFromXLS).
        ''' </summary>
        Friend Sub Update(ByVal vUpdateType As Integer, ByVal vShapeType As Integer, ByVal vAdjustRange As Boolean, ByVal vResetXLProps As Boolean, ByVal vStretchPicHeight As Boolean, ByRef rPreserveNumberFormatting As Integer, ByRef rCancelled As Boolean)
            UpdateFromXLS(vUpdateType, vShapeType, vAdjustRange, vResetXLProps, vStretchPicHeight, rPreserveNumberFormatting, rCancelled)
        End Sub

        ''' <summary>
        ''' Copies the link's source as a picture (a metafile) in the Excel that runs; True when
        ''' the copy is on the clipboard.
        ''' </summary>
        Private Function GetMetafileHelper(ByVal vExcelApp As Object) As Boolean
            If vExcelApp Is Nothing Then
                SrcLM.LocateResult = VBC.dmLocateXLClosed
                Return False
            End If
            SrcLM.LocateResult = mPPTDLL.CopySourcePicture(mDOM.CallXL(), SrcLM)
            Return SrcLM.LocateResult = VBC.dmLocateOK
        End Function

        ''' <summary>
        ''' The source, placed anew as vShapeType at the shape's place, takes the shape's place: its
        ''' name, and its size unless vAdjustRange (with vStretchPicHeight, only its width is kept).
        ''' The old shape is deleted. SrcLM.LocateResult says how it went; on failure the shape
        ''' stays as it was.
        ''' </summary>
        Private Sub UpdateFromXLSHelper(ByVal vStatus As ExcelStatus, ByVal vUpdateType As Integer, ByVal vShapeType As Integer, ByVal vAdjustRange As Boolean, ByVal vResetXLProps As Boolean, ByVal vStretchPicHeight As Boolean, ByRef rPreserveNumberFormatting As Integer, ByRef rCancelled As Boolean, ByVal vBatch As Boolean, ByVal vSilent As Boolean)
            If Not vStatus.CanLinkToExcel Then
                SrcLM.LocateResult = vStatus.LocateResult
                Return
            End If
            Dim result As Integer
            Dim newShape As PowerPoint.Shape
            If vShapeType = VBC.dmDestDMShape Then
                If Not GetMetafile() Then Return
                Try
                    newShape = mPPTDLL.PastePicture(Slide, Shape.Left, Shape.Top)
                Catch ex As Exception
                    Logger.LogError("Pasting the picture failed.", ex)
                    SrcLM.LocateResult = VBC.dmLocateClipboardIssue
                    Return
                End Try
                SrcLM.DestType = CStr(vShapeType)
                SrcLM.LastUpdate = Now.ToString()
                newShape.Tags.Add(mConst.dmTagPPTSource, SrcLM.GetXML())
            Else
                newShape = mPPTDLL.PlaceLinkedShape(Slide, SrcLM, vShapeType, Shape.Left, Shape.Top, result)
                SrcLM.LocateResult = result
                If newShape Is Nothing Then Return
            End If
            If Not vAdjustRange Then
                newShape.Width = Shape.Width
                If Not vStretchPicHeight Then newShape.Height = Shape.Height
            End If
            newShape.Name = Shape.Name
            Shape.Delete()
            Shape = newShape
            SrcLM.LocateResult = VBC.dmLocateOK
            If Not vSilent Then LogUpdateResult()
        End Sub

    End Class

End Namespace
