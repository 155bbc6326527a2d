''' <summary>
''' The colour that marks an exception (a linked item whose source failed) and whether it is used,
''' as one settings source (IExceptionColorSettings) keeps them.
''' </summary>
Public Class ExceptionColorModel
    Private ReadOnly _settings As IExceptionColorSettings

    Public Sub New(settings As IExceptionColorSettings)
        _settings = settings
    End Sub

    ''' <summary>
    ''' The colour as an OLE colour (&amp;HBBGGRR).
    ''' </summary>
    Public Property Color As Integer
        Get
            Return _settings.GetExceptionColor()
        End Get
        Set(value As Integer)
            _settings.SetExceptionColor(value)
        End Set
    End Property

    Public Property ShouldUseColor As Boolean
        Get
            Return _settings.GetExceptionColorEnabled()
        End Get
        Set(value As Boolean)
            _settings.SetExceptionColorEnabled(value)
        End Set
    End Property
End Class
