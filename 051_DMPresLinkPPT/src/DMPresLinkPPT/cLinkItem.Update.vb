Imports DMVBLibB
Imports Microsoft.Office.Interop
Imports Logger = EvtaTra.Utilities.Logger
Imports VBC = DMVBLibB.mConst

Namespace DMPresLinkPPT

    Partial Public Class cLinkItem

        ''' <summary>
        ''' The kind of linked item (a dmDest... value, as LinkedItemCategory counts them): picture,
        ''' embedded sheet or chart, MS Graph, text, Word table, PowerPoint table. The kind the link
        ''' was made as (its landmark's DestType) where it is recorded, else the shape's.
        ''' </summary>
        Public Function ShapeType() As Integer
            If IsNumeric(SrcLM.DestType) AndAlso CInt(SrcLM.DestType) > 0 Then Return CInt(SrcLM.DestType)
            Return iApp.ShapeType(Shape)
        End Function

        ''' <summary>
        ''' Whether the item takes its source's new size when it is updated: the shape's
        ''' "AdjustRange" tag.
        ''' </summary>
        Public Function AdjustRange() As Boolean
            Dim tag As String = ""
            Try
                tag = Shape.Tags(mConst.dmTagPPTAdjustRange)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            Return tag = CStr(True)
        End Function

        ''' <summary>
        ''' Updates the item from its source, located already (SrcLM): a text link's or linked text's
        ''' text, a table's values, or the picture or embedded object placed again where it was, as
        ''' vShapeType. SrcLM.LocateResult says how it went. The further options the callers
        ''' pass are not used here.
        ''' </summary>
        Public Sub Update(ByVal vUpdateType As Integer, ByVal vShapeType As Integer, ByVal vAdjustRange As Boolean, ByVal vResetXLProps As Boolean, ByVal vStretchPicHeight As Boolean, ByRef rPreserveNumberFormatting As Integer, ByRef rCancelled As Boolean, ByVal ParamArray vOptions() As Object)
            Dim handler As Object = mDOM.CallXL()
            If handler Is Nothing Then
                SrcLM.LocateResult = VBC.dmLocateXLClosed
                Return
            End If
            Try
                If IsTextLink() OrElse vShapeType = VBC.dmDestText Then
                    Dim text As String = mPPTDLL.SourceText(handler, SrcLM)
                    If text Is Nothing Then
                        SrcLM.LocateResult = VBC.dmLocateLandmarkNA
                        Return
                    End If
                    If IsTextLink() Then
                        Dim textRange As PowerPoint.TextRange = If(gTextLink.TextRange, gTextLink.GetShapeTextRange())
                        textRange.Text = text
                    Else
                        Shape.TextFrame.TextRange.Text = text
                        SaveLandmark()
                    End If
                ElseIf vShapeType = VBC.dmDestPowerPointTable Then
                    Dim values As Object = handler.CopyOpenRangeMSGraph(SrcLM.FileName, SrcLM.AddrActual, SrcLM.Path, SrcLM.FileUID)
                    If values Is Nothing Then
                        SrcLM.LocateResult = VBC.dmLocateLandmarkNA
                        Return
                    End If
                    mPPTDLL.FillTable(Shape.Table, mPPTDLL.ValuesAsTable(values))
                    SaveLandmark()
                Else
                    Dim cancelled As Boolean = rCancelled
                    gShapeLink.Update(vUpdateType, vShapeType, vAdjustRange, vResetXLProps, vStretchPicHeight, rPreserveNumberFormatting, cancelled)
                    rCancelled = cancelled
                    Return
                End If
                SrcLM.LastUpdate = Now.ToString()
                SrcLM.LocateResult = VBC.dmLocateOK
            Catch ex As Exception
                Logger.LogError("Updating the linked item failed.", ex)
                SrcLM.LocateResult = VBC.dmLocateCantUpdateText
            End Try
        End Sub

        ''' <summary>
        ''' Stores the shape link's landmark (with the update's time) in its shape's tag.
        ''' </summary>
        Private Sub SaveLandmark()
            SrcLM.LastUpdate = Now.ToString()
            gShapeLink.Shape.Tags.Add(mConst.dmTagPPTSource, SrcLM.GetXML())
        End Sub

    End Class

End Namespace
