Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis
Imports DMPresLinkPPT.DMLogging
Imports DMPresLinkPPT.DMSettings
Imports EvtaTra
Imports System.Windows
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT
    ''' <summary>
    '''   Controls batch operations, such as disabling screen updating.
    ''' </summary>
    Partial Public Class BatchOperation
        Inherits DisposableBase

        ''' <summary>
        '''   The amount of time this method was instantiated for.
        '''   We use this to check for any issues in our code leaving a batch operation alive longer than expected.
        ''' </summary>
        Private ReadOnly _elapsedTimer As Stopwatch

        ''' <summary>
        ''' Shared by every instance. While it is True, NewPresLinkBatchOperation hands out no new
        ''' batch, so nested callers run inside the outer batch.
        ''' </summary>
        Private Shared _AreWithinBatch As Boolean

        ''' <summary>
        ''' Returns Nothing when a batch is already active. Callers must handle Nothing and must not
        ''' expect an object of their own to dispose.
        ''' </summary>
        Public Shared Function NewPresLinkBatchOperation() As BatchOperation
            If _AreWithinBatch Then
                Return Nothing
            End If

            Return New BatchOperation
        End Function

        ''' ------------------------------------------------------------------------------------------------------
        ''' <summary>
        '''   A class that has various settings and performance related optimizations.
        '''   The behavior of each of these optimizations is controlled through a registry setting.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------------
        Private Class BatchOptimizationSettings
            Private Const RegValueCacheDispatcher As String = "BatchCacheDispatcher"

            Public ShouldCacheDispatcher As Boolean
        End Class

    End Class
End Namespace
