Imports System.Drawing.Printing

''' <summary>
''' Finds windows by their class.
''' </summary>
Public Class iWinEnum

    ''' <summary>The first window of class vClassName under vParent (at any depth); zero when there is none.</summary>
    Public Function FindChildWindow(vParent As IntPtr, vClassName As String) As IntPtr
        Dim lFound As IntPtr = IntPtr.Zero
        DMUtilities.Win.EnumChildWindows(vParent,
            Function(hWnd As IntPtr, ByRef lParam As IntPtr) As Boolean
                Dim lClass As New System.Text.StringBuilder(256)
                DMUtilities.Win.GetClassName(hWnd, lClass, lClass.Capacity)
                If lClass.ToString() <> vClassName Then Return True
                lFound = hWnd
                Return False
            End Function, IntPtr.Zero)
        Return lFound
    End Function
End Class
