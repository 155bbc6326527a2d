Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.Extensions
    ''' <summary>
    '''   Contains ext methods that make it easier to work with PP slides
    ''' </summary>
    Public Module SlidesExtensions
        ''' <summary>
        '''   Copies all shapes of <paramref name="sourceSlide"/> and pastes them onto <paramref name="targetSlide"/>,
        '''   retrying while PowerPoint reports a transient failure.
        ''' </summary>
        <Extension()>
        Public Function CopyPasteAllShapes(sourceSlide As Slide, targetSlide As Slide, Optional maxRetries As Integer = 5, Optional retainClipboardContents As Boolean = False) As ShapeRange
            If sourceSlide Is Nothing Then
                Throw New ArgumentNullException(NameOf(sourceSlide))
            End If
            If targetSlide Is Nothing Then
                Throw New ArgumentNullException(NameOf(targetSlide))
            End If

            ' If maxRetries is zero or less, no attempt is made and the InvalidOperationException
            ' below is thrown at once.
            For attempt As Integer = 1 To maxRetries
                Try
                    ' Both the copy and the paste are redone on each attempt, so every paste uses
                    ' freshly copied content.
                    sourceSlide.Shapes.Range().Copy()
                    Dim pastedShapes As ShapeRange = targetSlide.Shapes.PasteSpecial(PpPasteDataType.ppPasteShape)
                    If Not retainClipboardContents Then
                        ClearoutClipboard()
                    End If
                    Return pastedShapes
                Catch ex As COMException
                    ' Only E_FAIL is treated as transient and retried; any other COM error is
                    ' rethrown.
                    If ex.ErrorCode <> &H80004005 Then
                        Throw
                    End If
                    ' With the default of 5 attempts, this waits up to about 2.5 seconds in total
                    ' before giving up.
                    Thread.Sleep(500)
                End Try
            Next

            Throw New InvalidOperationException("Can not copy/past source shapes from slide " & sourceSlide.SlideIndex)
        End Function

        ''' <summary>
        '''   Finds the 1-based index of the shape with <paramref name="shapeId"/> on the <paramref name="slide"/>, or -1.
        ''' </summary>
        <Extension()>
        Public Function FindShapeIndex(slide As Slide, shapeId As Integer) As Integer
            If slide Is Nothing Then
                Throw New ArgumentNullException(NameOf(slide))
            End If

            ' The Shapes collection is 1-based, which is why the returned index is 1-based as
            ' well.
            For index As Integer = 1 To slide.Shapes.Count
                Dim shape As Shape = slide.Shapes(index)
                Dim found As Boolean = shape.Id = shapeId
                ' Each shape wrapper is released as the loop goes, including the matching one, so
                ' only its index is returned.
                If Marshal.IsComObject(shape) Then
                    Marshal.ReleaseComObject(shape)
                End If
                If found Then
                    Return index
                End If
            Next

            Return -1
        End Function
    End Module
End Namespace
