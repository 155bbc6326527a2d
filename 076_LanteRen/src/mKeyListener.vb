''' <summary>
''' The keyboard hook's callback (mDOM keeps its delegate alive). The add-in's hot keys reach it as
''' ribbon and director actions, so the callback takes no key (0); nothing installs the hook.
''' </summary>
Friend Delegate Function ListenerCallback(ByVal uCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

Friend Module mKeyListener

    Public Function KeyListener(ByVal uCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Integer
        Return 0
    End Function

End Module
