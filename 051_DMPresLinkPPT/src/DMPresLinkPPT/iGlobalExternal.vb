' Exposes an iGlobal subclass to COM under a fixed ProgId and GUID, and routes each override
' through MainThreadExecutor.SyncExecuteOnNewStaThread. Each override puts the matching MyBase
' call, with its arguments unchanged, in a lambda and hands it to that executor. Members that
' return a value use Function lambdas and return what the executor gives back. Members that return
' nothing use Sub lambdas. The base class does the real work. ShapeType is the exception: it calls
' DMVBLibB.iApp directly.
Imports EvtaTra.Utilities

Namespace DMPresLinkPPT
	''' <summary>
	''' ComVisible with AutoDual publishes a class interface built from this class's public members
	''' to both late-bound and early-bound COM clients. The Guid is the class ID and the ProgId is
	''' the name clients create it by, so changing either can break registered callers. Reordering
	''' members can also break them, because the dual interface follows member layout.
	''' </summary>
	<System.Runtime.InteropServices.ComVisible(True)>
	<System.Runtime.InteropServices.ProgId("DMPresLinkPPT_NET.iGlobalExternal")>
	<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)>
	<System.Runtime.InteropServices.Guid("43B9C546-1160-4CDD-A748-42623EF91D22")>
	Public Class iGlobalExternal
		Inherits iGlobal

#Region "Overrides - methods returning value"
		Public Overrides Function ActivateOpenShape(ByVal vFileName As String, ByVal vShapeName As String, ByVal vDMSheetSlide As String) As Boolean
			' Calling MyBase inside the lambda reaches the iGlobal implementation directly, while
			' calling ActivateOpenShape on Me would re-enter this override and loop; every
			' override below relies on the same pattern.
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ActivateOpenShape(vFileName, vShapeName, vDMSheetSlide))
		End Function

		''' <summary>
		''' vVar defaults to Nothing, and the lambda captures whatever value arrived, so the base
		''' sees exactly what the COM caller passed, or Nothing when the caller omitted it.
		''' </summary>
		Public Overrides Function BuildEmbTabbedTableFromXL(Optional ByVal vVar As Object = Nothing) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildEmbTabbedTableFromXL(vVar))
		End Function

		Public Overrides Function BuildEmbWordTableFromXL(Optional ByVal vVar As Object = Nothing) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildEmbWordTableFromXL(vVar))
		End Function

		Public Overrides Sub CloseSource(ByVal vFileName As String)
			' CloseSource returns nothing, so a Sub lambda is handed to the executor and no value
			' goes back to the caller.
			MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CloseSource(vFileName))
		End Sub

		Public Overrides Function CopyOpenShapePicture(ByVal vArgs As Object) As Boolean
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.CopyOpenShapePicture(vArgs))
		End Function

		''' <summary>
		''' Both arguments are typed Object so COM clients can pass any VARIANT; they reach the base
		''' without inspection.
		''' </summary>
		Public Overrides Function EnsureStdFileLoaded(ByVal vStdFileVar As Object, ByVal vSrcFilesVar As Object) As Object
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.EnsureStdFileLoaded(vStdFileVar, vSrcFilesVar))
		End Function

		Public Overrides Function ImportBookAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportBookAreaFromPPA(vFromXL, vEmbedded))
		End Function

		''' <summary>
		''' All three parameters are optional, defaulting to False, an empty string and False; the
		''' lambda forwards whichever values arrive, defaults included.
		''' </summary>
		Public Overrides Function ImportCellFromXLAsTextFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportCellFromXLAsTextFromPPA(vFromXL, vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Function ImportFromXLAsPictureFromPPA(Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportFromXLAsPictureFromPPA(vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Function ImportSheetAreaFromPPA(Optional ByVal vFromXL As Boolean = False, Optional ByVal vEmbedded As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportSheetAreaFromPPA(vFromXL, vEmbedded))
		End Function

		Public Overrides Function ImportXLRangeAsMSGraph(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsMSGraph(vFromXL, vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Function ImportXLRangeAsXLC(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsXLC(vFromXL, vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Function ImportXLRangeAsPPTTable(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsPPTTable(vFromXL, vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Sub ImportCSV(ByVal csv As String)
			' The csv text is passed to the base as it is, with no check here for Nothing or empty
			' input.
			MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ImportCSV(csv))
		End Sub

		Public Overrides Function ImportXLRangeAsXLS(Optional ByVal vFromXL As Boolean = False, Optional ByVal vNameToUse As String = "", Optional ByVal vOKToReplaceSel As Boolean = False) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsXLS(vFromXL, vNameToUse, vOKToReplaceSel))
		End Function

		Public Overrides Function LoadLMsToSrcFileVar(ByVal vSrcFileVar As Object, ByVal vSrcLMsVar As Object) As Object
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LoadLMsToSrcFileVar(vSrcFileVar, vSrcLMsVar))
		End Function

		''' <summary>
		''' openDocumentOptions is the one strongly typed DMDMSLib parameter among these overrides;
		''' it is captured and forwarded like the rest, and vMRUNames becomes Nothing when the
		''' caller omits it.
		''' </summary>
		Public Overrides Function LocateSourceFile(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal openDocumentOptions As DMDMSLib.OpenDocumentOptions, Optional ByVal vMRUNames As Object = Nothing) As Object
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LocateSourceFile(vFileName, vPath, vFileID, openDocumentOptions, vMRUNames))
		End Function

		Public Overrides Function LocateSourceShape(ByVal vFileName As String, ByVal vPath As String, ByVal vFileID As Object, ByVal vDMWksName As String, ByVal vLandmark As String, ByVal vLMFriendly As String, ByVal vSheetLevelAddr As String, ByVal vReadOnly As Boolean, ByVal vActivate As Boolean) As Object
			' All nine arguments, including the vReadOnly and vActivate flags, go to the base in
			' declaration order.
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LocateSourceShape(vFileName, vPath, vFileID, vDMWksName, vLandmark, vLMFriendly, vSheetLevelAddr, vReadOnly, vActivate))
		End Function

		Public Overrides Function MakeTableOutline() As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.MakeTableOutline())
		End Function

		Public Overrides Function QuickGrabFromXL(Optional ByVal vArgs As Object = Nothing) As Integer
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickGrabFromXL(vArgs))
		End Function

		Public Overrides Function QuickGrabSrcLMVar() As Object
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickGrabSrcLMVar())
		End Function

		Public Overrides Function GetLinkedSlideInfo(ByVal vSlide As Object) As Object
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.GetLinkedSlideInfo(vSlide))
		End Function

		''' <summary>
		''' This member is not an override and is not wrapped, so it runs on the calling thread. It
		''' always passes False and True as the two flags to DMVBLibB.iApp.ShapeType.
		''' </summary>
		Public Function ShapeType(ByVal vShape As Object) As Integer
			Return DMVBLibB.iApp.ShapeType(vShape, False, True)
		End Function

		Public Overrides Function TotalNames() As Integer
			' Even this parameterless count query goes through the executor instead of being
			' answered on the calling thread.
			Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.TotalNames())
		End Function
#End Region

#Region "Overrides - methods returning nothing"
		Public Overrides Sub UpdateSmartComponentDynamicMenu()
			' This parameterless menu update goes through the executor exactly like the
			' value-returning members, only with a Sub lambda.
			MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateSmartComponentDynamicMenu())
		End Sub

		Public Overrides Sub ReplaceSmartComponent(ByVal vTag As String)
			' vTag is forwarded unchanged, with no check here for Nothing or empty text.
			MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ReplaceSmartComponent(vTag))
		End Sub

		Public Overrides Sub UpdateColorSettingsDynamicMenu()
			MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateColorSettingsDynamicMenu())
		End Sub
#End Region


	End Class

End Namespace
