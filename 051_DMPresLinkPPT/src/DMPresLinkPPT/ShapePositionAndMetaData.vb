' Plain data holders. ShapeMetaData keeps a shape name and slide ID twice, once for the shape and
' once for a size shape. ShapePositioningSizing keeps a position and size.
' ShapePositionAndMetaData pairs one of each behind getters only.
Namespace DMPresLinkPPT
Public Class ShapePositionAndMetaData
    Private ReadOnly gShapeMetaData As ShapeMetaData
    Private ReadOnly gShapePositionSizing As ShapePositioningSizing

    ''' <summary>
    ''' With no As clause the property is typed Object, so callers reach the ShapeMetaData only
    ''' through a cast or late binding; the same holds for ShapePositionSizing.
    ''' </summary>
    Public ReadOnly Property ShapeMetaData
        Get
            Return gShapeMetaData
        End Get
    End Property

    Public ReadOnly Property ShapePositionSizing
        Get
            Return gShapePositionSizing
        End Get
    End Property


End Class


Public Class ShapeMetaData
    Private _shapeName As String
    Private _slideID As Integer
    Private _sizeShapeName As String
    Private _slideIDSize As Integer


    Public ReadOnly Property ShapeName As String
        Get
            Return _shapeName
        End Get
    End Property

    Public ReadOnly Property SlideID As Integer
        Get
            Return _slideID
        End Get
    End Property

    Public ReadOnly Property SizeShapeName As String
        Get
            Return _sizeShapeName
        End Get
    End Property

    Public ReadOnly Property SlideIDSize As Integer
        Get
            Return _slideIDSize
        End Get
    End Property
End Class


'this class uses the measurement unit 'points'
Public Class ShapePositioningSizing
    Public Property Width As Single
    Public Property Height As Single
    Public Property Top As Single
    Public Property Left As Single

    Public Property TopIsVerticalMidpoint As Boolean
    Public Property LeftIsHorizontalMidpoint As Boolean
End Class
End Namespace
