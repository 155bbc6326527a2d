Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Excel's thread for the tests: one STA thread that runs their steps in turn, as Excel runs the
''' add-in's calls (the dispatcher's commands go through the dispatcher of the thread that started it).
''' It ends with the tests of the class.
''' </summary>
Public NotInheritable Class ExcelThread
    Implements IDisposable

    Private ReadOnly _steps As New BlockingCollection(Of Action)
    Private ReadOnly _thread As Thread

    Public Sub New()
        _thread = New Thread(Sub()
                                 For Each lStep In _steps.GetConsumingEnumerable()
                                     lStep()
                                 Next
                             End Sub)
        _thread.SetApartmentState(ApartmentState.STA)
        _thread.Start()
    End Sub

    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim()
            _steps.Add(Sub()
                           Try
                               body()
                           Catch ex As Exception
                               failure = ex
                           End Try
                           done.Set()
                       End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then Throw New Exception("The step on Excel's thread failed", failure)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _steps.CompleteAdding()
        _thread.Join()
    End Sub
End Class
