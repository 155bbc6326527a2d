' Wraps PowerPoint interop shapes with helpers for exact sizing, bullet formatting, shape type
' tests and finding what the user has selected. Each instance carries a matched shape, its name,
' its slide id and a Cousins collection that is created on construction. Most members are shared
' functions that read the active window's selection through SafePPTCalls and mDom.HostApp. The
' selection helpers build on each other: they fetch the first selected shape or child shape, check
' the window's text selection against it, and compare parent group ids for group tests. Most
' members log failures and return Nothing or False instead of raising.
Imports DMPPTLib
Imports System.Runtime.InteropServices
Imports DMDMSLib
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint
Imports ShapeRange = Microsoft.Office.Interop.PowerPoint.ShapeRange

Namespace DMPPTLib
Partial Public Class iPPTShape
    Public Shape As Microsoft.Office.Interop.PowerPoint.Shape
    Public BestMatch As iPPTShape
    Public Allocated As Boolean
    Public Cousins As DMVBLibB.iCollection
    Public ShapeName As String
    Public SlideID As Integer

    ''' <summary>
    ''' Runs Class_Initialize_Renamed so that Cousins starts as an empty collection rather than
    ''' Nothing on every new instance.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Sets an exact size that may change the shape's proportions. A zero or negative side is
    ''' rejected with a logged error. The aspect lock is turned off so the width assignment does not
    ''' rescale the height just set, and the lock is then put back as it was.
    ''' </summary>
    Private Sub ForceShapeDimensions(ByVal vShape As Microsoft.Office.Interop.PowerPoint.Shape, ByVal vWidth As Single, ByVal vHeight As Single)
        If vHeight <= 0 OrElse vWidth <= 0 Then
            Logger.LogError("The specified shape dimensions are 0. Failed to resize shape")
            Exit Sub
        End If
        Dim bLockAspectRatio As Boolean = CBool(vShape.LockAspectRatio)
        vShape.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoFalse
        vShape.Height = vHeight
        vShape.Width = vWidth
        vShape.LockAspectRatio = bLockAspectRatio
    End Sub
    ''' <summary>
    ''' Copies the shapes of the first slide that ActiveSlides returns into a plain Collection. It
    ''' returns an empty collection when no slide is active, and Nothing after a logged error,
    ''' because the trap falls through to the end of the function.
    ''' </summary>
    Private Function GetCurrentSlideShapeCollection(vPres As Microsoft.Office.Interop.PowerPoint.Presentation) As Microsoft.VisualBasic.Collection
        On Error GoTo trap
        Dim lCollection As New Microsoft.VisualBasic.Collection
        Dim lShape As Microsoft.Office.Interop.PowerPoint.Shape
        Dim lSlides As iCollection = DMPPTLib.mDom.oPres.ActiveSlides(vPres)
        If lSlides.Count = 0 Then
            Return lCollection
        End If
        For Each lShape In CType(lSlides.Item(1), Microsoft.Office.Interop.PowerPoint.Slide).Shapes
            lCollection.Add(lShape)
        Next

        Return lCollection

trap:
        Logger.LogError(Err.Description)
    End Function
    ''' <summary>
    ''' Deletes each shape of the current slide that is not, by reference, in rCollection. The
    ''' shapes are first copied into a separate collection, so deleting one does not disturb the
    ''' loop over the rest.
    ''' </summary>
    Private Sub RemoveShapesNotInCollection(ByRef rCollection As Microsoft.VisualBasic.Collection, ByRef rPres As Microsoft.Office.Interop.PowerPoint.Presentation)
        On Error GoTo trap
        Dim lShp As Microsoft.Office.Interop.PowerPoint.Shape
        For Each lShp In GetCurrentSlideShapeCollection(rPres)
            If Not ShapeExistsInCollection(lShp, rCollection) Then
                lShp.Delete()
            End If
        Next
        Exit Sub
trap:
        Logger.LogError(Err.Description)
    End Sub
    ''' <summary>
    ''' Tests membership with Is, which is object identity, not a match by name or id. A Nothing
    ''' collection ends the function without a True result.
    ''' </summary>
    Private Function ShapeExistsInCollection(ByRef rShape As Microsoft.Office.Interop.PowerPoint.Shape, ByRef rCollection As Microsoft.VisualBasic.Collection)
        On Error GoTo trap
        If rCollection Is Nothing Then Exit Function
        For Each Shp As Microsoft.Office.Interop.PowerPoint.Shape In rCollection
            If Shp Is rShape Then
                Return True
            End If
        Next
        Exit Function
trap:
        Logger.LogError(Err.Description)
    End Function
    ''' <summary>
    ''' Copies the shape's formatting with PickUp. Returns False for Nothing or when PickUp raises,
    ''' and DebuggerStepThrough keeps the debugger from stopping inside that expected failure.
    ''' </summary>
    <DebuggerStepThrough()> _
    Public Shared Function TryPickUp(ByVal vShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Try
            If vShape Is Nothing Then
                Return False
            End If
            vShape.PickUp()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps the library bullet code to a PowerPoint bullet type. Only numbered bullets get a style
    ''' and a start value one past vPrevNumber, so a list continuing after item 3 starts at 4, and
    ''' the default of 0 starts at 1.
    ''' </summary>
    Public Sub FormatBullet(ByVal vBullet As Microsoft.Office.Interop.PowerPoint.BulletFormat, ByVal vDMBulletIdx As Integer, Optional ByVal vPrevNumber As Integer = 0)
        If vBullet Is Nothing Then Exit Sub
        With vBullet
            .Type = PPTBulletType(vDMBulletIdx)
            If .Type = Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNumbered Then
                .Style = PPTBulletStyle(vDMBulletIdx)
                .StartValue = vPrevNumber + 1
            End If
        End With
    End Sub

    ''' <summary>
    ''' The shape with the id on the slide with the slide id, inside groups too; Nothing when the
    ''' slide holds none (the shape selector's search).
    ''' </summary>
    Public Function GetShapeByID(ByVal vPres As Microsoft.Office.Interop.PowerPoint.Presentation, ByVal vSlideID As Integer, ByVal vShapeID As Integer) As Microsoft.Office.Interop.PowerPoint.Shape
        ' The selector takes the shape id before the slide id, the reverse of this method's
        ' parameter order.
        Return New BelreVo.Utilities.Office.PowerPoint.PowerPointShapeSelector().GetShapeByID(vPres, vShapeID, vSlideID)
    End Function

    ''' <summary>
    ''' Reading PlaceholderFormat raises for a shape that is not a placeholder, and the handler then
    ''' ends the function with its default value of False.
    ''' </summary>
    Public Function IsPlaceholder(ByVal vShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Dim lType As Integer
        On Error GoTo trap
        lType = vShape.PlaceholderFormat.Type
        Return True
trap:
        'This is not a placeholder
    End Function

    ''' <summary>
    ''' Uses the same probe as IsPlaceholder: if reading PictureFormat.TransparentBackground raises,
    ''' the function ends with its default False, so True only means the property could be read.
    ''' </summary>
    Public Function IsPicture(ByVal vShape As Microsoft.Office.Interop.PowerPoint.Shape) As Boolean
        Dim lTransparentBackground As Integer
        On Error GoTo trap
        lTransparentBackground = vShape.PictureFormat.TransparentBackground
        Return True
trap:
    End Function

    Public Shared Function GetShapeOrGroupWithSelectedTextRange() As Shape
        Dim lSelectedShape As Object = GetShapeWithSelectedTextRange()

        ' When the first selected top-level shape holds the selected text, that shape is returned
        ' as it is.
        If lSelectedShape IsNot Nothing Then
            Return DirectCast(lSelectedShape, Shape)
        Else
            Dim myFirstSelectedShape As Shape = DirectCast(lSelectedShape, Shape)
            Dim lTextRange As TextRange = GetTextRangeInFirstSelectedShape(myFirstSelectedShape, True)
            lSelectedShape = myFirstSelectedShape
            If lTextRange IsNot Nothing Then
                Return SafePPTCalls.TryGetParentGroupOfShape(DirectCast(lSelectedShape, Shape))
            End If
        End If

        Return Nothing
    End Function

    Public Shared Function GetShapeWithSelectedTextRange(Optional useChildShape As Boolean = False) As Shape
        Dim foundShape As Shape
        ' foundShape is filled ByRef by GetTextRangeInFirstSelectedShape. It is returned only when
        ' a text range in that shape is selected, so a selected shape without a text selection
        ' gives Nothing.
        If GetTextRangeInFirstSelectedShape(foundShape, useChildShape) IsNot Nothing Then
            Return foundShape
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' useChildShape picks the first selected shape inside a group instead of the first top-level
    ''' shape. A table accepts any text selection, because IsTextRangeInShapeObject refuses tables;
    ''' a shape with a text frame needs the selected text to lie in its own frame.
    ''' rFirstSelectedShape keeps the shape found even when Nothing is returned.
    ''' </summary>
    Public Shared Function GetTextRangeInFirstSelectedShape(Optional ByRef rFirstSelectedShape As Shape = Nothing, Optional useChildShape As Boolean = False) As TextRange
        Try
            If useChildShape Then
                rFirstSelectedShape = GetFirstSelectedChildShape()
            Else
                rFirstSelectedShape = GetFirstSelectedShape()
            End If

            If rFirstSelectedShape Is Nothing Then Return Nothing

            Dim lSelection As Selection = DMPPTLib.mDom.HostApp.ActiveWindow.Selection
            If (CBool(rFirstSelectedShape.HasTable) AndAlso lSelection.Type = PpSelectionType.ppSelectionText) OrElse (CBool(rFirstSelectedShape.HasTextFrame) AndAlso IsTextRangeInShapeObject(lSelection.TextRange, rFirstSelectedShape)) Then
                Return lSelection.TextRange
            End If

            lSelection = Nothing
        Catch ex As Exception
            Logger.LogError(ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Walks from TextRange.Parent, the text frame, to that frame's Parent and compares the result
    ''' with the shape using Is. The argument checks throw only to reach the catch blocks, which log
    ''' the message and return False.
    ''' </summary>
    Public Shared Function IsTextRangeInShapeObject(ByVal childTextRange As TextRange, ByVal shapeToCheck As Shape) As Boolean
        Try
            If shapeToCheck Is Nothing Then Throw New ArgumentNullException("shapeToCheck parameter is Nothing")
            If CBool(shapeToCheck.HasTable) Then Throw New ArgumentException("shapeToCheck parameter is a Table. Cannot check if a table contains a specific text range")
            If childTextRange Is Nothing Then Throw New ArgumentNullException("textRange parameter is Nothing")
            Dim lTextframe As Object = childTextRange.Parent
            If lTextframe Is Nothing Then
                Logger.LogDebug("Failed to get text frame from the text range")
                Return False
            End If

            Return lTextframe.Parent Is shapeToCheck
        Catch ex As ArgumentException
            Logger.LogError(ex.Message)
            Return False
        Catch ex As Exception
            Logger.LogError(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets the range's parent group through SafePPTCalls and compares ids late-bound. Returns
    ''' False when group is Nothing or no parent group is found.
    ''' </summary>
    Public Shared Function IsShapeRangeWithinGroup(ByVal childShapeRange As ShapeRange, ByVal group As Shape) As Boolean
        If group Is Nothing Then Return False

        Dim myParentGroup As Object = SafePPTCalls.TryGetParentGroupOfShapeRange(childShapeRange)
        Return (myParentGroup IsNot Nothing AndAlso myParentGroup.Id = group.Id)
    End Function

    ''' <summary>
    ''' Same id comparison as IsShapeRangeWithinGroup, but for a single shape.
    ''' </summary>
    Public Shared Function IsShapeWithinGroup(ByVal childShape As Shape, ByVal group As Shape) As Boolean
        If group Is Nothing Then Return False

        Dim myParentGroup As Object = SafePPTCalls.TryGetParentGroupOfShape(childShape)
        Return (myParentGroup IsNot Nothing AndAlso myParentGroup.Id = group.Id)
    End Function

    ''' <summary>
    ''' Prefers the DMShapeName tag and falls back to the PowerPoint shape name when the tag is
    ''' empty. Returns Nothing, with a logged error, for a Nothing shape or any failure.
    ''' </summary>
    Public Shared Function GetDMShapeName(ByVal vShape As Microsoft.Office.Interop.PowerPoint.Shape) As String
        Try
            If vShape Is Nothing Then
                Throw New ApplicationException("No shape was passed into this function")
            End If

            Dim lName As String = vShape.Tags("DMShapeName")
            If String.IsNullOrEmpty(lName) Then
                lName = vShape.Name
            End If
            Return lName
        Catch ex As Exception
            Logger.LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True whenever SafePPTCalls yields a selected shape range; errors are logged and count as no
    ''' selection.
    ''' </summary>
    Public Function ShapesAreSelected() As Boolean
        Try
            Dim shapeRange As ShapeRange = SafePPTCalls.TryGetSelectedShapeRange(Nothing)
            Return shapeRange IsNot Nothing
        Catch ex As Exception
            Logger.LogError(ex.Message)
            Return False
        End Try
    End Function

    Public Shared Function GetFirstSelectedShape() As Shape
        Try
            Dim shapeRange As ShapeRange = SafePPTCalls.TryGetSelectedShapeRange(Nothing)
            ' ShapeRange is 1-based, so Item(1) is the first selected shape.
            If shapeRange IsNot Nothing Then Return shapeRange.Item(1)
        Catch ex As Exception
            Logger.LogError(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like GetFirstSelectedShape but over the range from TryGetSelectedChildShapeRange, and
    ''' logs the full exception.
    ''' </summary>
    Private Shared Function GetFirstSelectedChildShape() As Shape
        Try
            Dim shapeRange As ShapeRange = SafePPTCalls.TryGetSelectedChildShapeRange(Nothing)
            If shapeRange IsNot Nothing Then Return shapeRange.Item(1)
        Catch ex As Exception
            Logger.LogError(ex)
        End Try
        Return Nothing
    End Function

    Private Sub Class_Initialize_Renamed()
        Cousins = New DMVBLibB.iCollection
    End Sub

    ''' <summary>
    ''' PowerPoint's bullet for a library bullet code (mConst: none, bullet, A., 1., I.).
    ''' </summary>
    Private Shared Function PPTBulletType(ByVal vDMBulletIdx As Integer) As Microsoft.Office.Interop.PowerPoint.PpBulletType
        ' Only "none" and "bullet" have their own cases, so every other code, including an unknown
        ' one, becomes a numbered bullet and gets its style from PPTBulletStyle.
        Select Case vDMBulletIdx
            Case DMPPTLib.mConst.dmBulletNone : Return Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNone
            Case DMPPTLib.mConst.dmBulletBullet : Return Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletUnnumbered
            Case Else : Return Microsoft.Office.Interop.PowerPoint.PpBulletType.ppBulletNumbered
        End Select
    End Function

    Private Shared Function PPTBulletStyle(ByVal vDMBulletIdx As Integer) As Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle
        ' Only the A. and I. codes map to capital letters and Roman numerals; 1. and any other
        ' code fall through to Arabic numbers with a period.
        Select Case vDMBulletIdx
            Case DMPPTLib.mConst.dmBulletAlphaUCDot : Return Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletAlphaUCPeriod
            Case DMPPTLib.mConst.dmBulletRomanUCDot : Return Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletRomanUCPeriod
            Case Else : Return Microsoft.Office.Interop.PowerPoint.PpNumberedBulletStyle.ppBulletArabicPeriod
        End Select
    End Function
End Class
End Namespace
