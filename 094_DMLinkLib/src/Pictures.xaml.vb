Partial Public Class fUpdateIncorrectPath
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow


    Public bUpdate As Boolean

    ''' <summary>
    ''' All seven arguments go to Init unchanged, and only after InitializeComponent, so the
    ''' XAML-named controls such as QAtxtStoredPath already exist when Init runs.
    ''' </summary>
    Public Sub New(vFileName As String, vStoredPath As String, vOpenPath As String, vInitialRepeatValue As Boolean, vInitialLeaveIntactValue As Boolean, vDisableInitialRepeatBox As Boolean, vDisableLeaveIntactBox As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(vFileName, vStoredPath, vOpenPath, vInitialRepeatValue, vInitialLeaveIntactValue, vDisableInitialRepeatBox, vDisableLeaveIntactBox)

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

    Private gEvents As Boolean
    Private Const dmPoints As String = "points"
    Private Const dmMillimeters As String = "millimeters"
    Private Const dmCentimeters As String = "centimeters"
    Private Const dmInches As String = "inches"

    ''' <summary>
    ''' Same order as the path dialog: the radio buttons, text boxes and units combo box are built
    ''' before Init receives the sizing mode, height, width and units.
    ''' </summary>
    Public Sub New(vSizingMode As Integer, vHeight As Double, vWidth As Double, vUnits As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(vSizingMode, vHeight, vWidth, vUnits)

    End Sub

End Class
