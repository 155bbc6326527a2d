Imports DMLinkLib
Imports EvtaTra
Imports DMUtilities
Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities
Imports System.Windows

Namespace DMPresLinkPPT
	'Value class representing slide info to recreate
	Public Class cSlideInfo
        ''' <summary>
        ''' Holds only stored values. Nothing here reads a live slide.
        ''' </summary>
        Private gImageName As String
		Private gSlideTitle As String
		Private gSlideID As Integer
		Private gSlideIndex As Integer
		Private gSourcePres As String
		Private gCategory As String
		Private gImageFolder As String
		Private gExt As String

        Public ReadOnly Property ImageFolder As String
            Get
                Return gImageFolder
            End Get
        End Property

        ''' <summary>
        ''' The name and the title return the same stored value.
        ''' </summary>
        Function GetSlideName() As String
			Return gSlideTitle
		End Function

		Function GetSlideTitle() As String
			Return gSlideTitle
		End Function

	End Class
End Namespace
