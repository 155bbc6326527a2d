' Code-behind for the modal window that asks how to align shapes to a chart. The constructor binds
' the window to an AlignToChartViewModel and adds OK and Cancel buttons to the window's right-hand
' button area. OK runs the view model's Apply and then closes the window; Cancel only closes it.
Imports System.ComponentModel
Imports BrataRex
Imports BrataRex.CustomChromeWindow
Imports BrataRex.DynamicControlBar
Imports DMUtilities
Imports DMVBLibB
Imports Microsoft.Windows.Controls

Namespace DMPresLinkPPT.ShapeTools.AlignShapesToChart
    Public Class AlignToChartView
        Inherits CustomChromeWindow

        Private ReadOnly _viewModel As AlignToChartViewModel
        Private _ShowMinimizeMaximize As Boolean = False

        Public Sub New(ByVal viewModel As AlignToChartViewModel)

            ' The base window is constructed from the host application's window handle before any
            ' other setup runs.
            MyBase.New(mDOM.HostApp.HWND)

            If viewModel Is Nothing Then Throw New ArgumentNullException(NameOf(viewModel))
            _viewModel = viewModel
            ' DataContext is set before InitializeComponent so the XAML bindings already see the
            ' view model when the markup loads.
            DataContext = viewModel

            InitializeComponent()
            AddControlModels()
            Me.Name = "QAwndAlignToChart"

        End Sub

        ''' <summary>
        ''' The field is never changed in this class, so this always returns False.
        ''' </summary>
        Protected Overloads Overrides ReadOnly Property ShowMinimizeMaximize As Boolean
            Get
                Return _ShowMinimizeMaximize
            End Get
        End Property

        Private Sub AddControlModels()
            ' Buttons are added in order, so OK comes before Cancel in the right-hand area; each
            ' button runs its handler through a RelayCommand.
            Dim oOKBtnModels = New ButtonDataModel("QAbtnOk", "OK", New RelayCommand(AddressOf QAbtnOK_Click), "", True)
            RightControlModelsSource.Add(oOKBtnModels)
            Dim oBtnModels = New ButtonDataModel("QAbtnCancel", "Cancel", New RelayCommand(AddressOf QAbtnCancel_Click), "", False, True)
            RightControlModelsSource.Add(oBtnModels)
        End Sub


        Private Sub QAbtnOK_Click()
            Try
                ' Apply catches its own alignment errors, so the window normally closes even when
                ' alignment fails. This catch only logs anything else that escapes, and the window
                ' then stays open.
                _viewModel.Apply()
                Me.Close()
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
            End Try
        End Sub

        Private Sub QAbtnCancel_Click()
            Me.Close()
        End Sub

    End Class
End Namespace
