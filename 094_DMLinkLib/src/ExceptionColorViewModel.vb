' Exposes an ExceptionColorModel to WPF binding by turning its integer colour into a brush and
' copying its use flag. The constructor and RefreshColorAndState push the model's values through
' SetColorAndState, whose property setters raise PropertyChanged. DoubleClickCommand runs
' ChangeColor, which edits the model's colour in a dialog and then refreshes. The model holds the
' colour, and the bound properties only follow it after a refresh.
Imports System.ComponentModel
Imports DMUtilities
Imports System.Windows.Input
Imports System.Windows.Media
Partial Public Class ExceptionColorViewModel
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler _
    Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Dim _colorInfo As ExceptionColorModel

    Private _command As RelayCommand
    Dim _backgroundColor As SolidColorBrush
    Public Property BackgroundColor As SolidColorBrush
        Get
            Return _backgroundColor
        End Get
        Set(value As SolidColorBrush)
            _backgroundColor = value
            NotifyPropertyChanged("BackgroundColor")
        End Set
    End Property

    Dim _shouldUseColor As Boolean
    Public Property ShouldUseColor As Boolean
        Get
            Return _shouldUseColor
        End Get
        Set(value As Boolean)
            _shouldUseColor = value
            NotifyPropertyChanged("ShouldUseColor")
        End Set
    End Property

    Public ReadOnly Property DoubleClickCommand() As ICommand
        Get
            If (_command Is Nothing) Then
                ' The command is built on first read and then reused, so every binding gets the
                ' same instance.
                Me._command = New RelayCommand(AddressOf ChangeColor, Nothing)
            End If
            Return Me._command
        End Get
    End Property

    Public Sub RefreshColorAndState()
        ' The flag is only read from the model here, and the ShouldUseColor setter does not write
        ' back to it.
        SetColorAndState(_colorInfo.Color, _colorInfo.ShouldUseColor)
    End Sub


    Public Sub New(colorInfo As ExceptionColorModel)
        _colorInfo = colorInfo
        ' This fills the brush and flag before any binding reads them. A Nothing model throws
        ' here.
        RefreshColorAndState()
    End Sub

    ''' <summary>
    ''' Shows the colour (an OLE colour, &amp;HBBGGRR) and whether it is used.
    ''' </summary>
    Public Sub SetColorAndState(vColor As Integer, vShouldUseColor As Boolean)
        ' The masks keep each byte in 0–255, so CByte cannot overflow. For example, &H0000FF gives
        ' red 255, green 0 and blue 0.
        BackgroundColor = New SolidColorBrush(System.Windows.Media.Color.FromRgb(CByte(vColor And &HFF), CByte((vColor >> 8) And &HFF), CByte((vColor >> 16) And &HFF)))
        ShouldUseColor = vShouldUseColor
    End Sub

    ''' <summary>
    ''' A double click picks another colour and keeps it in the settings.
    ''' </summary>
    Private Sub ChangeColor(parameter As Object)
        Using dialog As New System.Windows.Forms.ColorDialog With {.Color = System.Drawing.ColorTranslator.FromOle(_colorInfo.Color)}
            ' On cancel, the model and the shown colour are left as they were.
            If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            ' ToOle returns the same BBGGRR integer layout that SetColorAndState unpacks.
            _colorInfo.Color = System.Drawing.ColorTranslator.ToOle(dialog.Color)
        End Using
        RefreshColorAndState()
    End Sub
End Class
