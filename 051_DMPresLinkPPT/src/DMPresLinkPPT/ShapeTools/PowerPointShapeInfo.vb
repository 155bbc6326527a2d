' Takes a one-time snapshot of a PowerPoint shape, copying its parent slide id, shape id, name,
' position, size and tags into plain properties. The constructor reads everything from the shape
' up front, so later reads don't go back to PowerPoint. Width and height can also be reported in
' inches.
Option Explicit On
Imports Microsoft.Office.Interop
Imports DMPPTLib
Imports DMInterfaces.Pitchbook

Namespace DMPresLinkPPT.ShapeTools
    Public Class PowerPointShapeInfo
        Implements IPowerPointShapeInfo
        Public Function GetShapeWidthInInches() As Double Implements IPowerPointShapeInfo.GetShapeWidthInInches
            ' Divides the stored width in points by the library's points-per-inch value.
            Return Width / oDMVBLib.iStdUnits.PointsPerInch
        End Function
        Public Function GetShapeHeightInInches() As Double Implements IPowerPointShapeInfo.GetShapeHeightInInches
            Return Height / oDMVBLib.iStdUnits.PointsPerInch
        End Function

        Private Function ConvertTagsToDictionary(tags As PowerPoint.Tags) As IDictionary(Of String, String)
            Dim tagDictionary = New Dictionary(Of String, String)()
            ' When tags is Nothing, the result is an empty dictionary; tag indexes are 1-based.
            If Not IsNothing(tags) Then
                For i = 1 To tags.Count
                    ' Each tag is read in its own Try, so one failing tag, such as a duplicate
                    ' name rejected by Dictionary.Add, is logged and skipped instead of losing the
                    ' rest.
                    Try
                        Dim key As String = tags.Name(i)
                        Dim value As String = tags.Value(i)
                        tagDictionary.Add(key, value)
                    Catch ex As Exception
                        EvtaTra.Utilities.Logger.LogError($"Failed to process tag at index {i}: {ex.Message}", ex)
                    End Try
                Next
            End If
            Return tagDictionary
        End Function
        Public Sub New(shape As PowerPoint.Shape)
            If shape Is Nothing Then Throw New ArgumentNullException(NameOf(shape))

            Dim parent As PowerPoint.Slide = SafePPTCalls.TryGetShapeParent(shape)
            ' -1 marks a shape whose parent slide could not be obtained.
            SlideId = If(parent IsNot Nothing, parent.SlideID, -1)
            Id = shape.Id
            Name = shape.Name
            Top = shape.Top
            Left = shape.Left
            Width = shape.Width
            Height = shape.Height
            Tags = ConvertTagsToDictionary(shape.Tags)
        End Sub

        ''' <summary>
        ''' The only property with a setter, so it can be changed after construction.
        ''' </summary>
        Public Property SlideId As Integer Implements IPowerPointShapeInfo.SlideId
        Public ReadOnly Property Id As Integer Implements IPowerPointShapeInfo.Id
        Public ReadOnly Property Name As String Implements IPowerPointShapeInfo.Name
        Public ReadOnly Property Top As Single Implements IPowerPointShapeInfo.Top
        Public ReadOnly Property Left As Single Implements IPowerPointShapeInfo.Left
        Public ReadOnly Property Width As Single Implements IPowerPointShapeInfo.Width
        Public ReadOnly Property Height As Single Implements IPowerPointShapeInfo.Height
        Public ReadOnly Property Tags As IDictionary(Of String, String) Implements IPowerPointShapeInfo.Tags
    End Class
End Namespace
