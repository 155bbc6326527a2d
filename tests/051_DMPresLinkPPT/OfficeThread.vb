Imports System.Reflection
Imports System.Threading

''' <summary>
''' Runs a test's body on an STA thread of its own, as Office runs the add-ins. The add-ins'
''' main-thread executor binds to the first thread that connects one: it is let go for the body, so
''' the body's thread binds it, and given back after, so no later test waits on a thread that ended
''' (or on the runner's thread, blocked here in Join).
''' </summary>
Friend Module OfficeThread

    Friend Sub Run(body As Action)
        Dim executor As FieldInfo = GetType(EvtaTra.Utilities.MainThreadExecutor).GetField("_mainDispatcher", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim boundBefore As Object = executor.GetValue(Nothing)
        Dim failure As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     Try
                                         body()
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        executor.SetValue(Nothing, Nothing)
        thread.Start()
        thread.Join()
        executor.SetValue(Nothing, boundBefore)
        If failure IsNot Nothing Then Throw New Exception("The step on Office's thread failed", failure)
    End Sub

End Module
