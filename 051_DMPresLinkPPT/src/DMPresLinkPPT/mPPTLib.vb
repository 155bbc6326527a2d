' Helpers for the PowerPoint side of the add-in. They find a shape on a given slide by its DM
' shape name, change the PresLink updates root path for admin products, and convert between
' inches, centimetres and points. All converters share the points-per-inch and
' centimetres-per-inch constants, and both inch converters round through one private helper.
Imports EvtaTra.Utilities
Imports DMPPTLib.iPPTShape
Imports DMPresLinkPPT.TemplateManagers
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
Friend Module mPPTLib
    ''' <summary>
    ''' Returns the first shape on the slide whose DM name, from GetDMShapeName rather than the
    ''' PowerPoint name, equals vName. No match, or any error (which is logged), gives Nothing.
    ''' </summary>
    Public Function FindShapeByNameAndSlideID( _
        ByVal vName As String, _
        ByVal vSlides As PowerPoint.Slides, _
        ByVal vSlideId As Integer) As PowerPoint.Shape

        Dim oItem As PowerPoint.Shape
        Try
            Dim oSlide As PowerPoint.Slide = DMPPTLib.SafePPTCalls.TryGetSlideByID(vSlides, vSlideId)

            For Each oItem In oSlide.Shapes
                If GetDMShapeName(oItem) = vName Then
                    Return oItem
                End If
            Next oItem
            Return Nothing
        Catch ex As Exception
            Logger.LogError(ex, 4)
        End Try
    End Function

    Public Sub UpdatePreslinkFolderRootPath(ByVal rootPath As String)
        Try
            ' Only admin products change the path, and the cached delta metadata is cleared right
            ' after it is set. Failures are logged, not raised.
            If mDOM.oDMVBLib.iProduct.Admin Then
                mDOM.oDMVBLib.iFileLocations.SetUpdatesPresLinkRootPath(rootPath)
                DeltaMetadataRepository.Instance.ClearDeltaMetadata()
            End If
        Catch ex As Exception
            Logger.LogError("Failed to update PresLink root template update path.", ex)
        End Try
    End Sub
    Private Const PointsPerInch As Double = 72
    Private Const CentimetersPerInch As Double = 2.54

    ''' <summary>
    ''' Inches in points; rounded to vDecimals places when vDecimals is above 0.
    ''' </summary>
    Public Function DMInchesToPoints2(vInches As Double, Optional vDecimals As Integer = 0) As Single
        ' Example: 1.5 inches gives 1.5 * 72 = 108 points.
        Return RoundIfAsked(vInches * PointsPerInch, vDecimals)
    End Function

    Public Function DMPointsToInches(vPoints As Double, Optional vDecimals As Integer = 0) As Single
        Return RoundIfAsked(vPoints / PointsPerInch, vDecimals)
    End Function

    Public Function DMCentimetersToPoints(vCentimeters As Double) As Single
        Return CSng(vCentimeters / CentimetersPerInch * PointsPerInch)
    End Function

    Public Function DMPointsToCentimeters(vPoints As Double) As Single
        Return CSng(vPoints / PointsPerInch * CentimetersPerInch)
    End Function

    Private Function RoundIfAsked(vValue As Double, vDecimals As Integer) As Single
        ' Zero or negative vDecimals skips rounding. Math.Round uses banker's rounding by default,
        ' so 1.125 at 2 decimals gives 1.12.
        Return CSng(If(vDecimals > 0, Math.Round(vValue, vDecimals), vValue))
    End Function
End Module
End Namespace
