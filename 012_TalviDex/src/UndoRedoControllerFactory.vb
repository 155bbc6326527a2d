' Lets COM clients, through a fixed ProgID and GUID, get the undo and redo controller returned by
' mDOM.oDMXLLib.iUndoRedo.
Imports System.Runtime.InteropServices
Imports DMInterfaces

<ComVisible(True)>
<ProgId("DMFastTrack.UndoRedoControllerFactory")>
<ClassInterface(ClassInterfaceType.None)>
<Guid("53A13A86-D2DD-4C9B-9CAA-2DFA93DC709A")>
Public Class UndoRedoControllerFactory
    Function GetUndoRedoController() As IRedoUndoController
        Return mDOM.oDMXLLib.iUndoRedo(False)
    End Function
End Class
