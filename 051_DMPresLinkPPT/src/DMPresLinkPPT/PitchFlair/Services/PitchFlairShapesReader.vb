' Reads the user's current PowerPoint shape selection and turns it into shape data, paired with
' the number of shapes selected. Any failure is logged and shown to the user in a message box. The
' method then returns Nothing instead of throwing, so callers must check for a missing result.
Imports DMPresLinkPPT.PitchFlair.Inputs
Imports BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
Imports Microsoft.Office.Interop.PowerPoint

Imports DMPresLinkPPT.PitchFlair.Presentation
Imports DMPresLinkPPT.PitchFlair.Interfaces
Imports EvtaTra.Utilities
Imports DMVBLibB

Namespace DMPresLinkPPT.PitchFlair.Services
    Public Class PitchFlairShapesReader
        Implements IPitchFlairShapesReader

        Public Function ReadShapes() As (List(Of ShapeData), Integer)? _
            Implements IPitchFlairShapesReader.ReadShapes

            Try
                Dim mayBeSelectedShapes As ShapeRange = Nothing
                Dim errMessage As String = Nothing
                ' When no usable selection exists, the error text is both logged and shown, and
                ' Nothing tells the caller to stop.
                If Not TryGetShapeSelection(HostApp, mayBeSelectedShapes, errMessage) Then
                    Logger.LogDebug("ERROR: " & errMessage)
                    iScreen.DMMsgBox("", errMessage, vbOKOnly, dmPlainCaption)
                    Return Nothing
                End If

                ' Shapes need not hold text, and they must be selected only when at most one shape
                ' is selected; a selection of 3 gives MustBeSelected False.
                Dim shapeSelectOptions = New ShapeChoice(
                    False, mayBeSelectedShapes.Count <= 1)

                Dim builder = New ShapeDataCollectionBuilder(shapeSelectOptions)
                Return (builder.Build(mayBeSelectedShapes), mayBeSelectedShapes.Count)
            Catch ex As Exception
                Logger.LogError(ex)
                iScreen.DMMsgBox("", "ReSlide encountered an error while getting the selected shapes, please try again. " &
                                  "If the issue persists, please contact Fabrikam support.", vbOKOnly,
                                  dmPlainCaption)
            End Try

            Return Nothing
        End Function

        Private Shared Function GetFullSlideShapeRange() As ShapeRange
            Dim errMessage As String = Nothing

            ' The error message from the lookup is discarded, and only the range is returned.
            Return TryGetShapeRangeForFullSlide(HostApp, errMessage)
        End Function
   
    End Class
End Namespace
