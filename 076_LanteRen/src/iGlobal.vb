' Forwards each public operation to the matching iGlobalBase override for Word. Every override
' here does no work of its own: it wraps the MyBase call in a lambda, hands that lambda to
' MainThreadExecutor.SyncExecuteOnNewStaThread, and returns whatever the helper returns. Each
' wrapper has its own Try/Catch that logs only the exception message through the aliased
' EvtaTra.Utilities.Logger and then swallows the exception, so callers never see a failure. A Sub
' just ends, and a Function falls through to the default value of its return type. Methods with
' ByRef parameters copy them into locals, let the lambda pass those locals to the base, and copy
' them back only after a successful call. Because the class uses ClassInterfaceType.AutoDual, its
' public overrides form its COM interface, so adding, removing or reordering them changes that
' interface for early-bound clients.
#Region "Imports"
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports DMCoiCom
Imports DMLinkLib
Imports EvtaTra
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Imports DMVBLibB
Imports BelreVo.Interop.CoiDirector
Imports BelreVo.Office.Productivity
Imports BrataRex.DMiGlobalBase
Imports BrataRex
Imports BelreVo.Utilities.Office
Imports BelreVo.Utilities.Atlas
Imports BelreVo.Utilities
Imports Logger = EvtaTra.Utilities.Logger

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Interop
Imports Microsoft.Office.Core
Imports System.Xaml

#End Region


''' <summary>
'''  New PresLink .NET version of the file, Word-specific
''' </summary>
''' <remarks>
''' It should work as a drop-in replacement for iGlobal.cls, replicating the exact methods and properties
''' in the old COM version.
''' </remarks>
<ComVisible(True), ProgId("LanteRen_NET.iGlobal"), ClassInterface(ClassInterfaceType.AutoDual), Guid("a1b825be-7d60-4e36-9c82-4f7feb22d1dc")> _
Public Class iGlobal
  Inherits iGlobalBase

  ''' <summary>
  ''' Creates the PresLink menus
  ''' </summary>
  Public Overrides Sub CreateDMMenus()
    ' The base menu creation runs inside the lambda rather than being called directly, so the base
    ' code runs wherever the helper runs it. Every override below repeats this shape, so a change
    ' to how the helper is called has to be made in each one.
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CreateDMMenus())
    Catch ex As Exception
      ' Only ex.Message is logged, so the exception type, stack trace and any InnerException are
      ' dropped. The exception goes no further, so a caller of CreateDMMenus cannot tell that menu
      ' creation failed.
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Deletion goes through the same helper as creation, so the base create and delete code run
  ''' under the same conditions. A failed delete is only logged, and any menus the base had not yet
  ''' removed stay in place.
  ''' </summary>
  Public Overrides Sub DeleteDMMenus()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.DeleteDMMenus())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub DMMenuState()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.DMMenuState())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' vSelection is captured by the lambda, and the base receives the same object reference. The
  ''' result is typed Object, so on any exception the function ends without a Return and yields
  ''' Nothing. A caller must therefore read Nothing as either no items or a failure.
  ''' </summary>
  Public Overrides Function GetLinkedItems(vSelection As Word.Selection) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.GetLinkedItems(vSelection))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Takes two ByRef flags, rLoadedEmpty and rCancel, next to nine ByVal options. VB does not allow
  ''' a ByRef parameter inside a lambda, which is why the body copies both flags into locals before
  ''' the helper call.
  ''' </summary>
  Public Overrides Function LinkedItemsInSel(Optional vSel As Word.Selection = Nothing, Optional vLoad As Boolean = False, Optional vLoadEmptyIfNone As Boolean = False, Optional ByRef rLoadedEmpty As Boolean = False, Optional vOnlyTextTables As Boolean = False, Optional vEvenIfNoLinks As Boolean = False, Optional vHTTPOnly As Boolean = False, Optional vWarn As Boolean = False, Optional vPrompt As Boolean = False, Optional vForceUnlinkIfUnchecked As Boolean = False, Optional ByRef rCancel As Boolean = False) As iCollection
    Try
      ' Seeding the locals with the incoming values keeps any value the base reads on the way in.
      ' For example, if a caller passes rCancel = True, the base sees True in cancel.
      Dim loadedEmpty As Boolean = rLoadedEmpty
      Dim cancel As Boolean = rCancel
      ' loadedEmpty and cancel are lifted into the lambda's closure and passed to the base by
      ' reference. Whatever the base writes to them is therefore visible in these locals once the
      ' helper returns.
      Dim result As iCollection = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LinkedItemsInSel(vSel, vLoad, vLoadEmptyIfNone, loadedEmpty, vOnlyTextTables, vEvenIfNoLinks, vHTTPOnly, vWarn, vPrompt, vForceUnlinkIfUnchecked, cancel))
      ' The copy-back runs only on the success path. If the base throws, these two lines are
      ' skipped: the caller's rLoadedEmpty and rCancel keep the values they went in with, for
      ' example False and False, and the function returns Nothing.
      rLoadedEmpty = loadedEmpty
      rCancel = cancel
      Return result
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' On success the base's Integer is returned. On any exception the catch logs and the function
  ''' ends without a Return, so the caller receives 0 and cannot tell a failure from a base result
  ''' of 0.
  ''' </summary>
  Public Overrides Function QuickSendPPT(vFromPPT As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vAskedReScaling As Boolean = False, Optional vRestoreFullScale As Boolean = False, Optional vOKToReplaceSel As Boolean = False) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickSendPPT(vFromPPT, vAutoKillBMs, vAskedReScaling, vRestoreFullScale, vOKToReplaceSel))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' All seven arguments are forwarded unchanged, including the default of vNameToUse and the 0
  ''' default of vForceShapeType, so the base alone decides what those defaults mean. A failure
  ''' again shows up as 0.
  ''' </summary>
  Public Overrides Function QuickGrab(vFromXL As Boolean, Optional vNameToUse As String = "", Optional vAutoKillBMs As Boolean = False, Optional vAskedReScaling As Boolean = False, Optional vRestoreFullScale As Boolean = False, Optional vOKToReplaceSel As Boolean = False, Optional vForceShapeType As Integer = 0) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickGrab(vFromXL, vNameToUse, vAutoKillBMs, vAskedReScaling, vRestoreFullScale, vOKToReplaceSel, vForceShapeType))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' This Sub and the two XL import Subs after it take no arguments and return nothing, so a caller
  ''' learns of a failure only from the log.
  ''' </summary>
  Public Overrides Sub ImportTableFromXLAsPicture()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ImportTableFromXLAsPicture())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ImportChartFromXLAsPicture()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ImportChartFromXLAsPicture())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ImportCellFromXLAsText()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ImportCellFromXLAsText())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub



  ''' <summary>
  ''' Three ByRef outputs make the round trip through locals: rSrcLMVar as Object, and the pixel
  ''' width and height as Integer.
  ''' </summary>
  Public Overrides Function BuildWordTable(vFromXL As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False, Optional vForPPT As Boolean = False, Optional ByRef rSrcLMVar As Object = Nothing, Optional ByRef rTableWidthPixels As Integer = 0, Optional ByRef rTableHeightPixels As Integer = 0) As Integer
    Try
      Dim srcLMVar As Object = rSrcLMVar
      Dim tableWidthPixels As Integer = rTableWidthPixels
      Dim tableHeightPixels As Integer = rTableHeightPixels
      ' The base fills srcLMVar, tableWidthPixels and tableHeightPixels through the closure. The
      ' Integer result comes from the helper's return value, not from these locals.
      Dim result As Integer = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildWordTable(vFromXL, vAutoKillBMs, vNameToUse, vOKToReplaceSel, vForPPT, srcLMVar, tableWidthPixels, tableHeightPixels))
      ' The three copy-backs are independent, but an exception skips all of them together. For
      ' example, if rTableWidthPixels = 0 goes in and the base throws, it stays 0 and the function
      ' also returns 0.
      rSrcLMVar = srcLMVar
      rTableWidthPixels = tableWidthPixels
      rTableHeightPixels = tableHeightPixels
      Return result
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Takes the same arguments as BuildWordTable minus the ByRef outputs, so no locals are needed
  ''' and the base call sits directly in the lambda.
  ''' </summary>
  Public Overrides Function BuildTabbedTable(vFromXL As Boolean, Optional vAutoKillBMs As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False, Optional vForPPT As Boolean = False) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildTabbedTable(vFromXL, vAutoKillBMs, vNameToUse, vOKToReplaceSel, vForPPT))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function


  Public Overrides Sub CheckLinkedText()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CheckLinkedText())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ImportByName()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ImportByName())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  Public Overrides Sub EditSource()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.EditSource())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' vTable and vOtherProps are references captured by the lambda, so any change the base makes to
  ''' the table acts on the caller's own table object. The two Integer and two Boolean settings are
  ''' plain ByVal copies.
  ''' </summary>
  Public Overrides Sub ChangeTableProps(vTable As Word.Table, vStetRowsAtTop As Integer, vStetRowsAtBottom As Integer, vStetBlankRows As Boolean, vStetBlankCols As Boolean, Optional vOtherProps As Object = Nothing)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ChangeTableProps(vTable, vStetRowsAtTop, vStetRowsAtBottom, vStetBlankRows, vStetBlankCols, vOtherProps))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' The reading counterpart of ChangeTableProps. All five settings come back through ByRef
  ''' parameters, so all five are staged in locals.
  ''' </summary>
  Public Overrides Sub FetchTableProps(vTable As Word.Table, ByRef rStetRowsAtTop As Integer, ByRef rStetRowsAtBottom As Integer, ByRef rStetBlankRows As Boolean, ByRef rStetBlankCols As Boolean, Optional ByRef rOtherProps As Object = Nothing)
    Try
      ' Each local starts from the caller's value, so a setting the base leaves untouched comes
      ' back unchanged. For example, if rStetRowsAtTop = 2 goes in and the base does not write it,
      ' 2 comes out.
      Dim stetRowsAtTop As Integer = rStetRowsAtTop
      Dim stetRowsAtBottom As Integer = rStetRowsAtBottom
      Dim stetBlankRows As Boolean = rStetBlankRows
      Dim stetBlankCols As Boolean = rStetBlankCols
      Dim otherProps As Object = rOtherProps
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.FetchTableProps(vTable, stetRowsAtTop, stetRowsAtBottom, stetBlankRows, stetBlankCols, otherProps))
      ' If the base throws, none of these five assignments run. The caller's variables all keep
      ' their pre-call values, so there is never a partial update with some settings fetched and
      ' others not.
      rStetRowsAtTop = stetRowsAtTop
      rStetRowsAtBottom = stetRowsAtBottom
      rStetBlankRows = stetBlankRows
      rStetBlankCols = stetBlankCols
      rOtherProps = otherProps
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub TableProps()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.TableProps())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ViewSource()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ViewSource())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' vLinkObject goes to the base as the same cLinkObject reference. ViewSource above takes no
  ''' argument, so only this variant lets the caller choose the link object.
  ''' </summary>
  Public Overrides Sub ViewSourceForLinkObject(vLinkObject As cLinkObject)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ViewSourceForLinkObject(vLinkObject))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub UpdateShape()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateShape())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Declared with no As clause, which Option Strict Off allows, so the function is typed Object.
  ''' It returns whatever the base produced, or Nothing after a logged failure.
  ''' </summary>
  Public Overrides Function UpdateAllSilent()
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateAllSilent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Has no result, unlike UpdateAllSilent, so an error inside the base update leaves the caller
  ''' with no signal except the log line.
  ''' </summary>
  Public Overrides Sub UpdateAll()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.UpdateAll())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' Any window the base opens is opened from inside the helper call. This override resumes only
  ''' when that call returns, and an exception raised there is logged rather than shown to the user.
  ''' </summary>
  Public Overrides Sub ShowWizard()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ShowWizard())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub Unlink()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.Unlink())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub


  Public Overrides Sub ShapeFlip()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ShapeFlip())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ScaleShapeToFit()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ScaleShapeToFit())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ManageVersion()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ManageVersion())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub EditSettings()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.EditSettings())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ShowHelp()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ShowHelp())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' vDoc is passed through as the caller's Document reference without a Nothing check. How a
  ''' missing document is handled is left to the base, and any resulting exception is logged and
  ''' swallowed.
  ''' </summary>
  Public Overrides Sub CleanUpDocProps(vDoc As Word.Document)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CleanUpDocProps(vDoc))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub CutEvent()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CutEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub CopyEvent()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.CopyEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' BeforePasteEvent and AfterPasteEvent are separate helper calls, and no value passes between
  ''' them here. Anything the two must share has to be kept by the base, and a failure in the first
  ''' does not stop a caller from invoking the second.
  ''' </summary>
  Public Overrides Sub BeforePasteEvent()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BeforePasteEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Returns False on any exception, because the function ends without a Return and False is the
  ''' Boolean default. A failed check therefore reads the same as the base answering False.
  ''' </summary>
  Public Overrides Function PasteWillChangeTables() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.PasteWillChangeTables())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Sub AfterPasteEvent()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AfterPasteEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Only rCancel is ByRef here, so it alone is staged in a local. vDoc defaults to Nothing and is
  ''' forwarded as Nothing, leaving its handling to the base.
  ''' </summary>
  Public Overrides Function LinkedItemsInDoc(Optional vDoc As Word.Document = Nothing, Optional vForPaste As Boolean = False, Optional vLoad As Boolean = False, Optional vOnlyTextTables As Boolean = False, Optional vPrompt As Boolean = False, Optional ByRef rCancel As Boolean = False) As iCollection
    Try
      Dim cancel As Boolean = rCancel
      Dim result As iCollection = MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.LinkedItemsInDoc(vDoc, vForPaste, vLoad, vOnlyTextTables, vPrompt, cancel))
      ' As in LinkedItemsInSel, rCancel is written back only when the helper returns normally. On
      ' an exception the caller's cancel flag keeps its input value and the collection result is
      ' Nothing.
      rCancel = cancel
      Return result
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' String wrappers return Nothing when the base or the helper throws, because a VB function that
  ''' ends without a Return yields the default of String.
  ''' </summary>
  Public Overrides Function ViewSourceCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ViewSourceCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function UpdateCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' This function and the other NoDM...Event functions return Booleans, and each returns False
  ''' when its own call fails, whatever the base would have answered.
  ''' </summary>
  Public Overrides Function NoDMOpenEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMOpenEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMSaveEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMSaveEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMSaveAsEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMSaveAsEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMPrintEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMPrintEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMCutEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMCutEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMCopyEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMCopyEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function NoDMPasteEvent() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.NoDMPasteEvent())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' The 28 numbered String getters, OnDMOpen1 through OnDMPaste4, each make their own helper call.
  ''' Reading all four of one group takes four separate calls, and each can fail alone and give
  ''' Nothing for just that slot.
  ''' </summary>
  Public Overrides Function OnDMOpen1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMOpen1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMOpen2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMOpen2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMOpen3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMOpen3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMOpen4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMOpen4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSave1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSave1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSave2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSave2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSave3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSave3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSave4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSave4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSaveAs1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSaveAs1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSaveAs2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSaveAs2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSaveAs3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSaveAs3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMSaveAs4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMSaveAs4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPrint1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPrint1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPrint2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPrint2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPrint3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPrint3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPrint4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPrint4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCut1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCut1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCut2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCut2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCut3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCut3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCut4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCut4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCopy1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCopy1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCopy2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCopy2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCopy3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCopy3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMCopy4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMCopy4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPaste1() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPaste1())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPaste2() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPaste2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPaste3() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPaste3())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function OnDMPaste4() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.OnDMPaste4())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Like the other Suppress functions, this returns False on failure, so an exception inside the
  ''' base check leaves the caller with False rather than True.
  ''' </summary>
  Public Overrides Function SuppressOpen() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressOpen())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressSave() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressSave())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressSaveAs() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressSaveAs())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressPrint() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressPrint())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressCut() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressCut())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressCopy() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressCopy())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function SuppressPaste() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.SuppressPaste())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' vMacros is forwarded exactly as given. This wrapper does not split, check or log it, and if
  ''' the base throws while handling it, only the message is logged.
  ''' </summary>
  Public Overrides Sub RunMacros(vMacros As String)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.RunMacros(vMacros))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Function AutoFormatTable() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.AutoFormatTable())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function AutoFormatLargeTable() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.AutoFormatLargeTable())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Nothing here checks the order of calls relative to other table routines. This wrapper just
  ''' runs the base step, so any state that step needs must already be in place.
  ''' </summary>
  Public Overrides Sub AutoFitTableStep2()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.AutoFitTableStep2())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' BreakOutImportMenus and the Hide... getters that follow are Boolean getters with separate
  ''' helper calls. An error in any one of them reports False for that flag alone and leaves the
  ''' others unaffected.
  ''' </summary>
  Public Overrides Function BreakOutImportMenus() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BreakOutImportMenus())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideQuickXLImport() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideQuickXLImport())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HidePPTImport() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HidePPTImport())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideWordTables() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideWordTables())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideTabbedTables() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideTabbedTables())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportTableAsPicture() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportTableAsPicture())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportChartAsPicture() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportChartAsPicture())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportCellAsText() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportCellAsText())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportTableAsEmbXLS() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportTableAsEmbXLS())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportTableAsEmbXLC() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportTableAsEmbXLC())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideImportTableAsEmbMSGraph() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideImportTableAsEmbMSGraph())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideAutoFormatTable() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideAutoFormatTable())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideRotateShape() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideRotateShape())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HideScaleShape() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HideScaleShape())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function QuickXLImportCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickXLImportCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function BuildWordTableCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildWordTableCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportTableAsPictureCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportTableAsPictureCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportTableAsWordTableCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportTableAsWordTableCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportTableAsTabbedTableCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportTableAsTabbedTableCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportChartAsPictureCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportChartAsPictureCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportCellAsTextCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportCellAsTextCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ImportByNameCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportByNameCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function


  Public Overrides Function ScaleShapeToFitCaption() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ScaleShapeToFitCaption())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Sub ResizeTableFirstColumn()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ResizeTableFirstColumn())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Function FormatTableMac() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.FormatTableMac())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' vDocArray is typed Object and forwarded without inspection, so its shape is whatever the base
  ''' expects. The XML string result becomes Nothing if the base throws.
  ''' </summary>
  Public Overrides Function EmbWordTableSrcXMLFromDOT(vDocArray As Object) As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.EmbWordTableSrcXMLFromDOT(vDocArray))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  Public Overrides Function EmbWordTableSrcXML(vDoc As Word.Document) As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.EmbWordTableSrcXML(vDoc))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Object in, Object out: vVar goes to the base untouched, and the base's Object result is
  ''' returned as is, or as Nothing after a logged failure.
  ''' </summary>
  Public Overrides Function RebuildEmbWordTable(vVar As Object) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.RebuildEmbWordTable(vVar))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function UpdateEmbWordTable(vVar As Object) As Object
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.UpdateEmbWordTable(vVar))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' ToggleHighlightLinks, HighlightLinks, HighlightLinksEventsOn and SetHighlightLinks each make a
  ''' separate helper call. A toggle followed by a read is therefore two independent calls, and the
  ''' read can fail and give False even when the toggle succeeded.
  ''' </summary>
  Public Overrides Sub ToggleHighlightLinks()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ToggleHighlightLinks())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Function HighlightLinks() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HighlightLinks())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function HighlightLinksEventsOn() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.HighlightLinksEventsOn())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Sub SetHighlightLinks(vVal As Boolean)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.SetHighlightLinks(vVal))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Both optional arguments default to Nothing and are forwarded as Nothing, so how a missing
  ''' document or a missing set of linked items is treated is left to the base.
  ''' </summary>
  Public Overrides Sub HighlightFileLinks(Optional vDoc As Document = Nothing, Optional vLinkedItems As Object = Nothing)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.HighlightFileLinks(vDoc, vLinkedItems))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' vUp defaults to True, so a call with no arguments passes Nothing for vRange and True for vUp.
  ''' ScaleShapeUp and ScaleShapeDown further down are separate overrides with their own base calls,
  ''' not routed through this one.
  ''' </summary>
  Public Overrides Sub ScaleShape(Optional vRange As Range = Nothing, Optional vUp As Boolean = True)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ScaleShape(vRange, vUp))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' MyBase.dmHotKeyPrefix is written without parentheses, but VB still calls the base function
  ''' here, so the lambda returns its String result just as the other getters do.
  ''' </summary>
  Public Overrides Function dmHotKeyPrefix() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.dmHotKeyPrefix)
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ScalePictureUpKey() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ScalePictureUpKey())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function ScalePictureDownKey() As String
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ScalePictureDownKey())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function WarnHaltTrackChanges() As Boolean
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.WarnHaltTrackChanges())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' vArgs is typed Object and forwarded unchanged, and this wrapper does not unpack it. The
  ''' Integer result is 0 after a logged failure.
  ''' </summary>
  Public Overrides Function QuickGrabFromXL(Optional vArgs As Object = Nothing) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickGrabFromXL(vArgs))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Imports as XLS file, which is pure XL and still updatable
  ''' </summary>
  Public Overrides Function ImportXLRangeAsXLS(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "") As Integer
    ' Both optional arguments are forwarded with their declared defaults when the caller omits
    ' them. An exception in the base or the helper yields 0.
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsXLS(vFromXL, vNameToUse))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Imports as a Picture link, resulting in full DM table with Picture bitmap
  ''' </summary>
  Public Overrides Function ImportXLRangeAsXLC(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "", Optional vOKToReplaceSel As Boolean = False) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsXLC(vFromXL, vNameToUse, vOKToReplaceSel))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Has the same parameter list as ImportXLRangeAsXLS, without the vOKToReplaceSel flag that
  ''' ImportXLRangeAsXLC adds.
  ''' </summary>
  Public Overrides Function ImportXLRangeAsMSGraph(Optional vFromXL As Boolean = False, Optional vNameToUse As String = "") As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.ImportXLRangeAsMSGraph(vFromXL, vNameToUse))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' Takes only vArgs and returns only an Integer, so unlike BuildWordTable there are no ByRef
  ''' outputs to stage through locals.
  ''' </summary>
  Public Overrides Function BuildWordTableCalledFromXL(Optional vArgs As Object = Nothing) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildWordTableCalledFromXL(vArgs))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  Public Overrides Function BuildTabbedTableCalledFromXL(Optional vArgs As Object = Nothing) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildTabbedTableCalledFromXL(vArgs))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Has no As clause, so under Option Strict Off it returns Object: the base's result as is, or
  ''' Nothing on failure. Its Integer siblings give 0 instead.
  ''' </summary>
  Public Overrides Function BuildWordTableCalledFromPPT(Optional vArgs As Object = Nothing)
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.BuildWordTableCalledFromPPT(vArgs))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function


  ''' <summary>
  ''' These Word-side entry points are Subs, so a caller gets neither a result nor an error signal.
  ''' The call returning says nothing about whether the base completed its work.
  ''' </summary>
  Public Overrides Sub BuildWordTableCalledFromWord()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BuildWordTableCalledFromWord())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub
  Public Overrides Sub BuildTabbedTableCalledFromWord()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.BuildTabbedTableCalledFromWord())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub
  Public Overrides Sub QuickSendPPTFromWord()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.QuickSendPPTFromWord())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Calls MyBase.ScaleShapeUp, not the ScaleShape override above, so at this layer it makes one
  ''' helper call and passes no range or direction argument.
  ''' </summary>
  Public Overrides Sub ScaleShapeUp()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ScaleShapeUp())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ScaleShapeDown()
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ScaleShapeDown())
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Returns an Integer built from vArgs, unlike the Sub QuickSendPPTFromWord above. The result is
  ''' 0 after a logged failure.
  ''' </summary>
  Public Overrides Function QuickSendPPTFromPPT(Optional vArgs As Object = Nothing) As Integer
    Try
      Return MainThreadExecutor.SyncExecuteOnNewStaThread(Function() MyBase.QuickSendPPTFromPPT(vArgs))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Function
  ''' <summary>
  ''' vColor defaults to -1 and is passed through as -1, so what that default selects is decided by
  ''' the base. The same holds for ApplyBorderColor and ApplyTextColor.
  ''' </summary>
  Public Overrides Sub ApplyFillColor(Optional vColor As Integer = -1)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyFillColor(vColor))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

  Public Overrides Sub ApplyBorderColor(Optional vColor As Integer = -1)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyBorderColor(vColor))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub
  Public Overrides Sub ApplyTextColor(Optional vColor As Integer = -1)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.ApplyTextColor(vColor))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' vPopup is an Office CommandBarPopup reference that the lambda captures and passes to the base
  ''' as the same object. When the arguments are omitted, the defaults 0 for vWhichMenu and False
  ''' for vClearExisting are forwarded.
  ''' </summary>
  Public Overrides Sub PopulateDMColorMenu(Optional vWhichMenu As Integer = 0, Optional vPopup As Microsoft.Office.Core.CommandBarPopup = Nothing, Optional vClearExisting As Boolean = False)
    Try
      MainThreadExecutor.SyncExecuteOnNewStaThread(Sub() MyBase.PopulateDMColorMenu(vWhichMenu, vPopup, vClearExisting))
    Catch ex As Exception
      Logger.LogError(ex.Message)
    End Try
  End Sub

End Class
