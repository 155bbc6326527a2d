' Windows helpers for the library: checks on window state and titles by handle, color and font
' pickers that hand back the user's choice through ByRef arguments, the installed printer names,
' registry hive handles as Integer, and kernel32 calls for the computer name and system folders.
' Most members are Shared and keep no state. The window helpers pass handles to DMUtilities.Win or
' to the private GetWindowText declaration, and both GetWindowCaption overloads and
' GetForegroundWindowCaption end in that one call.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class iWinAPI

    Public hDMIcon As Integer
    Public Structure HelpForm
        Dim UForm As Object
        Dim OldWndProc As Integer
        Dim HelpFileFullName As String
    End Structure
    Public Shared Function IsWindowMinimized(ByVal hwnd As IntPtr) As Boolean
        ' WS_MINIMIZE is the style bit of a minimized window, so a nonzero And with the style
        ' means minimized.
        Dim WS_MINIMIZE As Integer = &H20000000
        Dim vStyle As Integer

        Try
            ' If the call or the narrowing fails, the Catch logs it and reports the window as not
            ' minimized.
            vStyle = DMUtilities.Win.GetWindowLongPtr(hwnd, DMUtilities.Win.GWL_STYLE).ToInt32
            IsWindowMinimized = ((vStyle And WS_MINIMIZE) <> 0)
        Catch ex As System.Exception
            EvtaTra.Utilities.Logger.LogError(ex)
            IsWindowMinimized = False
        End Try
    End Function

    Public Shared Function GetColorFromUser(ByRef rOleColor As Integer) As Boolean

        Dim D As New ColorDialog
        D.AnyColor = True
        ' FromOle turns the OLE integer into a Color, so the dialog opens on the caller's color;
        ' 255, for example, opens on red.
        D.Color = System.Drawing.ColorTranslator.FromOle(rOleColor)
        ' On Cancel, rOleColor keeps its value and the function returns its default, False.
        If D.ShowDialog() = DialogResult.OK Then
            rOleColor = System.Drawing.ColorTranslator.ToOle(D.Color)
            GetColorFromUser = True
        End If

    End Function

    Public Function GetFontFromUser(Optional ByRef rFontName As String = "", Optional ByRef rBold As Boolean = False, Optional ByRef rItalics As Boolean = False, Optional ByRef rFontSize As Integer = 0, Optional ByVal vMinFontSize As Integer = 8, Optional ByVal vMaxFontSize As Integer = 72) As Boolean

        Dim f As System.Drawing.Font
        Dim fs As System.Drawing.FontStyle

        Dim D As FontDialog

        ' Any error jumps to PROC_ERR, which only routes to PROC_EXIT, so a failure returns False
        ' after disposal.
        On Error GoTo PROC_ERR

        ' These defaults are written back through the ByRef arguments even when the user cancels.
        If rFontName = "" Then
            rFontName = "Arial"
        End If

        If rFontSize = 0 Then
            rFontSize = 10
        End If
        ' Bold and italic are flags, so when both are set the style is Bold Or Italic.
        If (rBold And rItalics) Then
            fs = FontStyle.Bold Or FontStyle.Italic
        ElseIf (rBold) Then
            fs = FontStyle.Bold
        ElseIf (rItalics) Then
            fs = FontStyle.Italic
        Else
            fs = FontStyle.Regular
        End If

        f = New System.Drawing.Font(rFontName, rFontSize, fs)

        D = New FontDialog
        D.Font = f
        D.MinSize = vMinFontSize
        D.MaxSize = vMaxFontSize

        If D.ShowDialog() <> DialogResult.Cancel Then
            rFontName = D.Font.Name
            rBold = D.Font.Bold
            rItalics = D.Font.Italic
            ' Font.Size is a Single; assigning it to the Integer rounds it to the nearest whole
            ' number, with halves going to even, so 10.5 becomes 10.
            rFontSize = D.Font.Size

            GetFontFromUser = True

        End If
PROC_EXIT:
        ' Disposal runs on success, cancel and error; D or f is Nothing when an error came before
        ' it was created.
        If D IsNot Nothing Then D.Dispose()
        If f IsNot Nothing Then f.Dispose()
        Exit Function

PROC_ERR:
        GoTo PROC_EXIT

    End Function

    ''' <summary>
    ''' Each of these Ansi calls fills a caller-made fixed-length String buffer; GetComputerName
    ''' also writes the name's length back through nSize.
    ''' </summary>
    Public Declare Ansi Function GetComputerName Lib "kernel32.dll" _
    Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Public Declare Ansi Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Public Declare Ansi Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' The root hives from DMUtilities.Win, narrowed to Integer.
    ''' </summary>
    Public Shared ReadOnly Property HKEY_CURRENT_USER As Integer
        Get
            Return DMUtilities.Win.HKEY_CURRENT_USER.ToInt32
        End Get
    End Property

    Public Shared ReadOnly Property HKEY_LOCAL_MACHINE As Integer
        Get
            Return DMUtilities.Win.HKEY_LOCAL_MACHINE.ToInt32
        End Get
    End Property

    ''' <summary>
    ''' The names of the printers installed on this machine.
    ''' </summary>
    Public Function AvailablePrinters() As Collection
        Dim printers As New Collection
        ' Names are added without keys, so the Collection is read by position, starting at 1.
        For Each printerName As String In Drawing.Printing.PrinterSettings.InstalledPrinters
            printers.Add(printerName)
        Next
        Return printers
    End Function

    Public Shared Function GetForegroundWindowCaption() As String
        'Gets the title of the current foreground window
        Dim vForegroundWindow As IntPtr
        vForegroundWindow = DMUtilities.Win.GetForegroundWindow
        ' A zero handle means there is no foreground window, and it gives "" instead of a call on
        ' a null handle.
        If vForegroundWindow <> IntPtr.Zero Then
            Return GetWindowCaption(vForegroundWindow)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The title of the window, "" when it has none.
    ''' </summary>
    Public Overridable Function GetWindowCaption(hwnd As Integer) As String
        ' GetWindowText copies at most Capacity minus one characters plus a terminator, so titles
        ' longer than 511 characters are cut.
        Dim caption As New System.Text.StringBuilder(512)
        GetWindowText(New IntPtr(hwnd), caption, caption.Capacity)
        Return caption.ToString()
    End Function

    Public Shared Function GetWindowCaption(hwnd As IntPtr) As String
        Dim caption As New System.Text.StringBuilder(512)
        GetWindowText(hwnd, caption, caption.Capacity)
        Return caption.ToString()
    End Function

    ''' <summary>
    ''' Brings the window to the front even when another process has the focus.
    ''' </summary>
    Public Shared Sub ReallySetForegroundWindow(hwnd As IntPtr)
        ' A zero handle returns at once.
        If hwnd = IntPtr.Zero Then Return
        DMUtilities.Win.SetForegroundWindow(hwnd)
    End Sub

    ''' <summary>
    ''' The Unicode entry point matches the StringBuilder marshalling, so titles keep characters
    ''' outside the ANSI code page.
    ''' </summary>
    Private Declare Unicode Function GetWindowText Lib "user32.dll" Alias "GetWindowTextW" (ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
End Class
