' Two dialogs that store the user's answer in public fields and then close, so the caller reads
' those fields after the window is gone. The first shows the stored path of a linked source file
' beside the path where a file of that name is open. Its Yes, No and Cancel buttons each set their
' own flag before closing. The second collects export sizing: either the default size or a given
' height and width in one of four units. It converts the typed size whenever the unit changes and
' copies the values to its g fields only when OK is pressed.
Partial Public Class fUpdateIncorrectPath
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow


    ''' <summary>
    ''' Only the Yes button sets this to True, so it stays False if the window is closed in any
    ''' other way.
    ''' </summary>
    Public bUpdate As Boolean

    Public Sub New(vFileName As String, vStoredPath As String, vOpenPath As String, vInitialRepeatValue As Boolean, vInitialLeaveIntactValue As Boolean, vDisableInitialRepeatBox As Boolean, vDisableLeaveIntactBox As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(vFileName, vStoredPath, vOpenPath, vInitialRepeatValue, vInitialLeaveIntactValue, vDisableInitialRepeatBox, vDisableLeaveIntactBox)

    End Sub



    Public bNo As Boolean

    ''' <summary>
    ''' Shows the stored path of the source and the path of the open file of that name; the two
    ''' check boxes start as given and may be locked.
    ''' </summary>
    Private Sub Init(vFileName As String, vStoredPath As String, vOpenPath As String, vInitialRepeatValue As Boolean, vInitialLeaveIntactValue As Boolean, vDisableInitialRepeatBox As Boolean, vDisableLeaveIntactBox As Boolean)
        lblIntro.Text = "The source file " & vFileName & " is open from another folder. Update the link to the open file?"
        QAtxtStoredPath.Text = vStoredPath
        QAtxtOpenPath.Text = vOpenPath
        QAchkboxRepeatMyAnswer.IsChecked = vInitialRepeatValue
        QAchkboxLeaveLinkInfo.IsChecked = vInitialLeaveIntactValue
        ' The Disable arguments are inverted into IsEnabled, so a locked box still shows its
        ' initial checked value.
        QAchkboxRepeatMyAnswer.IsEnabled = Not vDisableInitialRepeatBox
        QAchkboxLeaveLinkInfo.IsEnabled = Not vDisableLeaveIntactBox
    End Sub

    Private Sub fUpdateWrongPath_Activated(sender As Object, e As EventArgs)
        ' Keyboard focus goes to Yes each time the window is activated, not just the first time.
        QAbtnYes.Focus()
    End Sub

    Private Sub QAbtnYes_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        bUpdate = True
        Close()
    End Sub

    Private Sub QAbtnNo_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        bNo = True
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub
End Class

Partial Public Class fExportSizing
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

    Public gCanceled As Boolean
    Public gSizingMode As Integer
    Public gHeight As Double
    Public gWidth As Double
    Public gUnits As String
    Public gRemember As Boolean

    ''' <summary>
    ''' This stays False while Init fills the controls. Setting the selected unit and the radio
    ''' buttons there raises their handlers, which must not act until every control holds its
    ''' starting value.
    ''' </summary>
    Private gEvents As Boolean
    Private Const dmPoints As String = "points"
    Private Const dmMillimeters As String = "millimeters"
    Private Const dmCentimeters As String = "centimeters"
    Private Const dmInches As String = "inches"

    Public Sub New(vSizingMode As Integer, vHeight As Double, vWidth As Double, vUnits As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(vSizingMode, vHeight, vWidth, vUnits)

    End Sub


    ''' <summary>
    ''' The sizing mode (0: the default size, 1: the height and width given), the size and its unit.
    ''' </summary>
    Private Sub Init(vSizingMode As Integer, vHeight As Double, vWidth As Double, vUnits As String)
        gEvents = False
        For Each unit In {dmPoints, dmMillimeters, dmCentimeters, dmInches}
            QAcmbUnits.Items.Add(unit)
        Next
        ' An unknown unit such as "feet" falls back to points, and the height and width are shown
        ' unconverted.
        QAcmbUnits.SelectedItem = If(QAcmbUnits.Items.Contains(vUnits), vUnits, dmPoints)
        QAtxtHeight.Text = CStr(vHeight)
        QAtxtWidth.Text = CStr(vWidth)
        QArbtnDefault.IsChecked = vSizingMode = 0
        QArbtnSpecify.IsChecked = vSizingMode <> 0
        EnableSize()
        gEvents = True
    End Sub

    Private Sub EnableSize()
        ' IsChecked is nullable, and an indeterminate state counts as not specified.
        Dim specify As Boolean = QArbtnSpecify.IsChecked.GetValueOrDefault()
        QAtxtHeight.IsEnabled = specify
        QAtxtWidth.IsEnabled = specify
        QAcmbUnits.IsEnabled = specify
    End Sub

    Private Sub QArbtnToggle_Checked(sender As Object, e As System.Windows.RoutedEventArgs)
        If gEvents Then EnableSize()
    End Sub

    ''' <summary>
    ''' Turns the size into the unit chosen.
    ''' </summary>
    Private Sub QAcmbUnits_SelectedIndexChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' RemovedItems is empty on the first selection, so there is no previous unit to convert
        ' from.
        If Not gEvents OrElse e.RemovedItems.Count = 0 Then Return
        ' Both values are expressed as points per unit. Changing inches to millimeters gives
        ' fromPoints 72 and toPoints 72/25.4, so a height of 1 becomes 1 × 72 ÷ 2.8346 = 25.4.
        Dim fromPoints = PointsPerUnit(CStr(e.RemovedItems(0))), toPoints = PointsPerUnit(CStr(QAcmbUnits.SelectedItem))
        Dim value As Double
        ' Text that does not parse as a number is left unchanged. Values that do parse are rounded
        ' to two decimals.
        If Double.TryParse(QAtxtHeight.Text, value) Then QAtxtHeight.Text = CStr(Math.Round(value * fromPoints / toPoints, 2))
        If Double.TryParse(QAtxtWidth.Text, value) Then QAtxtWidth.Text = CStr(Math.Round(value * fromPoints / toPoints, 2))
    End Sub

    ''' <summary>
    ''' The result is the number of points in one unit. Points, and any name not listed, return 1.
    ''' </summary>
    Private Shared Function PointsPerUnit(vUnits As String) As Double
        Select Case vUnits
            Case dmInches : Return 72
            Case dmCentimeters : Return 72 / 2.54
            Case dmMillimeters : Return 72 / 25.4
            Case Else : Return 1
        End Select
    End Function

    Private Sub QAbtnOK_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        gSizingMode = If(QArbtnSpecify.IsChecked.GetValueOrDefault(), 1, 0)
        ' If the text is not a number, TryParse leaves gHeight at 0.
        Double.TryParse(QAtxtHeight.Text, gHeight)
        Double.TryParse(QAtxtWidth.Text, gWidth)
        gUnits = CStr(QAcmbUnits.SelectedItem)
        gRemember = QAchkboxRemember.IsChecked.GetValueOrDefault()
        ' This is reset explicitly, so OK reports not-cancelled even if the field held True
        ' before.
        gCanceled = False
        Close()
    End Sub

    Private Sub QAbtnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        gCanceled = True
        Close()
    End Sub
End Class
