' Holds Excel menu command ids, the names of command bars whose cut and copy are listed for
' replacement, and caption helpers that mark a command as the product's own.
' CommandeerNativeExcelOps reports the user setting that decides whether the product's cut, copy
' and paste stand in for Excel's.
Imports Microsoft.Office.Interop.Excel

Module mMenus
   Private gRecaptionedControls As Collection        'holds menu item controls whose captions should be changed by DMReplaceCommandWithDMVersion())
   Private gButtonHandlers As Collection
   Private gDMInsertCopiedCellsControls As Collection

#Region "Modular Constants (used only within this code module)"
   Private Const gID_COPY As Short = 19                    'Copy menu command ID
   Private Const gID_CUT As Short = 21                    'Cut menu command ID
   Private Const gID_PASTE As Short = 22                 'Paste menu command ID
   Private Const gID_PASTE_DROPDOWN As Short = 6002
   Private Const gID_MOVE_OR_COPY_SHEET As Short = 848

   Private Const gID_FILL_DOWN As Short = 372
   Private Const gID_FILL_RIGHT As Short = 371
   Private Const gID_FILL_UP As Short = 867
   Private Const gID_FILL_LEFT As Short = 868

   Private Const gBarDelim As String = "|"
   ''' <summary>
   ''' The list starts and ends with the delimiter, so every bar name sits between two delimiters,
   ''' such as |Cell|.
   ''' </summary>
   Private Const gBarCutCopyReplaceList As String = gBarDelim & _
                                                    "Cell" & gBarDelim & _
                                                    "Column" & gBarDelim & _
                                                    "Edit" & gBarDelim & _
                                                    "List Range Layout Popup" & gBarDelim & _
                                                    "List Range Popup" & gBarDelim & _
                                                    "Row" & gBarDelim & _
                                                    "Standard" & gBarDelim & _
                                                    "XML Range Popup" & gBarDelim

  Private Const gDMCommandCaptionSuffix As String = " (FDS)"

#End Region 'Modular Constants


#Region "Command-Bar Procs"
  ''' <summary>
  ''' The getter reads the setting again on each call, so it always reflects the stored value.
  ''' </summary>
  Public Property CommandeerNativeExcelOps(Optional vApplyHotKeys As Boolean = False) As Boolean
    Get
      CommandeerNativeExcelOps = mDOM.ReplaceNativeExcelOps()
    End Get
    Set(value As Boolean)
    End Set
  End Property

  ''' <summary>
  ''' Strips any existing suffix before adding it, so the suffix never doubles. For example, "Copy"
  ''' becomes "Copy (FDS)", and "Copy (FDS)" stays "Copy (FDS)".
  ''' </summary>
  Private Function CreateDMCaptionNote(vCaption As String) As String
    CreateDMCaptionNote = RemoveDMCaptionNote(vCaption) & gDMCommandCaptionSuffix
  End Function
  Private Function RemoveDMCaptionNote(vCaption As String) As String
    ' Strips only a trailing suffix. A caption without it, or with it elsewhere in the text, comes
    ' back unchanged.
    If Right(vCaption, Len(gDMCommandCaptionSuffix)) = gDMCommandCaptionSuffix Then
      RemoveDMCaptionNote = Left(vCaption, Len(vCaption) - Len(gDMCommandCaptionSuffix))
    Else
      RemoveDMCaptionNote = vCaption
    End If
  End Function

#End Region  'Command-Bar Procs

End Module
