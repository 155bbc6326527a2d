Imports Microsoft.Office.Interop
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT

    Partial Public Class cLinkItem

        ''' <summary>
        ''' The item stands for the link of the whole shape; Load reads it. With vSilent, a missing
        ''' shape is not logged.
        ''' </summary>
        Public Sub InitShapeLink(ByVal vShape As PowerPoint.Shape, Optional ByVal vSilent As Boolean = False)
            If vShape Is Nothing AndAlso Not vSilent Then Logger.LogError("InitShapeLink: no shape")
            gTextLink = Nothing
            gShapeLink = New cShapeLink With {.Shape = vShape}
        End Sub

        ''' <summary>
        ''' The item stands for one text link of the shape, whose landmark is given.
        ''' </summary>
        Public Sub InitTextLink(ByVal vShape As PowerPoint.Shape, ByVal vSrcLM As DMVBLibB.iSrcLM)
            gShapeLink = Nothing
            gTextLink = New cTextLink With {.Shape = vShape, .SrcLM = vSrcLM}
        End Sub

        ''' <summary>
        ''' Reads the shape link's landmark from its shape's tag; a shape without one gets the
        ''' locate result dmLocateNoLinks (logged unless vSilent). A text link's landmark is
        ''' already loaded.
        ''' </summary>
        Public Sub Load(Optional ByVal vSilent As Boolean = False)
            If IsTextLink() Then Return
            Dim landmarkXml As String = ""
            Try
                landmarkXml = gShapeLink.Shape.Tags(mConst.dmTagPPTSource)
            Catch ex As Exception
                Logger.LogError(ex)
            End Try
            If String.IsNullOrEmpty(landmarkXml) Then
                gShapeLink.SrcLM.LocateResult = oDMVBLib.iConst2.dmLocateNoLinks
                If Not vSilent Then Logger.LogInfo("The shape holds no link.")
                Return
            End If
            gShapeLink.SrcLM.LoadXML(landmarkXml)
        End Sub

    End Class

End Namespace
