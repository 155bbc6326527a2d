' Edits a collection of standard tags through a list box, a primary/secondary radio pair and an
' admin-only check box. Each control change writes to the tag at the list's selected index in
' StdTags, so list positions must match StdTags positions. Create and Edit open an fTagName dialog
' on a clone of StdTags, then rebuild or extend the list from StdTags. SetupOptionsAndSecurity
' refreshes the option controls from the selected tag after each selection reset.
Imports EvtaTra

Partial Public Class fStdTags

   ''' <summary>
   ''' The list is loaded on initialization only while this is False.
   ''' </summary>
   Public HndlEvents As Boolean
   Public StdTags As iStdTags
   Public OrigStdTags As iStdTags

   ''' <summary>
   ''' Set by edits and cleared by Cancel.
   ''' </summary>
   Private gDirty As Boolean

   Private gProductName As String
   Private gProductVersion As String
   Private gDMProductCodeName As String

   ' *** Methods ***
   Private Sub Form_Initialize()
      gProductName = Application.ApplicationName
      gProductVersion = Application.ApplicationVersion
      gDMProductCodeName = Application.ProductCodeName

      HndlEvents = True

   End Sub

#Region "Listbox (Tags) Routines"

   Private Sub AddSectionsToMainListbox()

      ' Guarded so that repeated loads do not add a second kTags section.
      If Not QAlstMain.SectionExists(kTags) Then QAlstMain.AddSection(kTags)

   End Sub

   Private Sub RemoveSectionsFromMainListbox()

      If QAlstMain.SectionExists(kTags) Then QAlstMain.RemoveSection(kTags)
   End Sub

   Private Sub LoadListBox() 'type, short description

      Dim SearchResult As iStdTag

      AddSectionsToMainListbox()
      QAlstMain.Items.Clear()
      ' AddTagToList skips names already listed, so StdTags entries with duplicate names appear
      ' once.
      For Each SearchResult In StdTags
         AddTagToList(SearchResult)
      Next SearchResult

   End Sub

   Private Function AddTagToList(ByVal ATag As iStdTag) As Integer

      Dim LItem As Short
      With QAlstMain
         LItem = .FindItem(ATag.Name)

         ' A row is added only when FindItem returns 0, and the function always returns 0.
         If LItem = 0 Then
            .AddItem(ATag.Name, ATag.Name, kTags)
         End If

      End With
      AddTagToList = 0
   End Function

   Private Sub DeleteTagFromList(ByVal Index As Integer)
      Dim I As Integer

      With QAlstMain
         .RemoveItem(Index)
      End With
      ' The list is refilled from StdTags after the removal; names FindItem still reports are not
      ' added again.
      For I = 0 To StdTags.Count - 1
         AddTagToList(StdTags.Item(I))
      Next I
   End Sub

   Private Sub ChangeTagItemInList(ByVal Index As Integer, ByVal NewText As String)
      Dim I As Integer
      With QAlstMain
         ' The whole list is rebuilt from StdTags, then the same index is reselected, so the
         ' edited name shows at its old position.
         .Items.Clear()
      End With
      For I = 0 To StdTags.Count - 1
         AddTagToList(StdTags.Item(I))
      Next I
      QAlstMain.SelectedIndex = Index
   End Sub

   Private Sub QAlstMain_Change() Handles QAlstMain.SelectionChanged

      ' Create is disabled here but always re-enabled below; only Edit and Delete depend on a
      ' selection.
      QAbtnCreate.IsEnabled = False
      QAbtnEdit.IsEnabled = False
      QAbtnDelete.IsEnabled = False
      If (QAlstMain.SelectedIndex >= 0) Then
         QAbtnEdit.IsEnabled = True
         QAbtnDelete.IsEnabled = True
      End If

      QAbtnCreate.IsEnabled = True

   End Sub


#End Region


#Region "Radio Button Routines"

   Private Sub LoadOptionButtons()

      Dim i As Integer
      Dim tStdTag As iStdTag
      ' Reads the tag at the selected index, so a row must be selected first.
      tStdTag = StdTags.Item(QAlstMain.SelectedIndex)
      If gDMProductCodeName = kDMOutlook Then
         If tStdTag.UseWithPrimary Then
            QArbtnPrimary.IsChecked = True
            ' Writes back the value just read, so the tag keeps its stored setting.
            tStdTag.UseWithPrimary = True
         Else

            QArbtnSecondary.IsChecked = True
            tStdTag.UseWithPrimary = False
         End If
      End If

   End Sub

#End Region

#Region "CheckBox Routine"


   Private Sub SetupCheckBox()
      Dim tStdTag As iStdTag
      ' Check if tag is locked and admin only properties
      tStdTag = StdTags.Item(QAlstMain.SelectedIndex)
      QAchkboxAdmin.IsChecked = tStdTag.AdminOnly
   End Sub

#End Region

#Region "Button Routine"

   Private Sub SetupButtons()
      'CANCEL in the TagName form when selected()
      If (QAlstMain.SelectedIndex < 0) And QAlstMain.Items.Count > 0 Then
         QAlstMain.SelectedIndex = 0
         SetupOptionsAndSecurity()
      End If


   End Sub

#End Region

#Region "Options and Security Routine"

   Private Sub SetupOptionsAndSecurity()
      ' Only for kDMOutlook are the radio buttons loaded from the tag; for other products they are
      ' left unchanged.
      If gDMProductCodeName = kDMOutlook Then
         LoadOptionButtons()
      End If
      Call SetupCheckBox()
      Call SetupButtons()
   End Sub
#End Region

   Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
      gDirty = False
      Me.Close()
   End Sub

   Private Sub QAwndStdTags_Initialize() Handles Me.Initialized
      Me.LayoutRoot.Name = "fStdTags"
      QAwndStdTags_GotFocus()
   End Sub

   Private Sub QAwndStdTags_GotFocus()

      ' Loading runs only while HndlEvents is False.
      If HndlEvents Then
      Else
         LoadListBox()
         ' Sets the button states before index 0 is selected and the option controls are filled
         ' for it.
         QAlstMain_Change()
         QAlstMain.SelectedIndex = 0
         SetupOptionsAndSecurity()
      End If
   End Sub


#Region "Button Clicks"

   Private Sub QAbtnCreate_Click() Handles QAbtnCreate.Click
      '**************************************
      '* Create new tag in list
      '**************************************

      Dim tStdTag As iStdTag
      Dim NewTagFormToDisplay As DMVBLibB.fTagName

      NewTagFormToDisplay = New DMVBLibB.fTagName
      With NewTagFormToDisplay
         ' The dialog receives a clone, so work on its collection does not touch StdTags.
         .StdTags = CType(StdTags.Clone(), iStdTags)
         .Top = Application.Top
         .Left = Application.Left
         ' The tag is taken from the dialog before it is shown; if the dialog is not cancelled,
         ' that object is added.
         tStdTag = .ActiveTag
      End With
      NewTagFormToDisplay.ShowDialog()
      ' In fTagName, Cancelled is set only by its Cancel button, so any other close counts as
      ' accepted.
      If NewTagFormToDisplay.Cancelled = True Then
         Exit Sub
      Else
         StdTags.Add(tStdTag)
         AddTagToList(tStdTag)
         QAlstMain.ForcePropertyChangeNotificationsOnSelectedItems()
      End If
   End Sub

   Private Sub QAbtnDelete_Click() Handles QAbtnDelete.Click
      Dim CurrentTag As iStdTag
      Dim ResponseIndex As Integer
      '**************************************
      '* Delete tag from list
      '**************************************

      With QAlstMain
         If .SelectedIndex < 0 Then
            Exit Sub
         End If
         ResponseIndex = .SelectedIndex
         CurrentTag = CType(StdTags.Item(ResponseIndex), iStdTag)
         ' Tags whose TagType is 0 cannot be deleted; an info message is logged instead.
         If CurrentTag.TagType = 0 Then
            LogError("PEI - Cannot delete this type of name.", kInfoType, kNotifyCurrentUser, True)
            Exit Sub
         End If
      End With
      ' The list entry and the StdTags entry are removed by the same index, collection first.
      StdTags.Delete(ResponseIndex)
      DeleteTagFromList(ResponseIndex)
      With QAlstMain
         ' The first row is reselected so that the option controls show an existing tag; with an
         ' empty list, SetupButtons finds nothing to select.
         If .Items.Count > 0 Then
            .SelectedIndex = 0
            .Focus()
            SetupOptionsAndSecurity()
         Else
            SetupButtons()
            QAlstMain.Focus()
         End If
      End With

   End Sub

   Private Sub QAbtnEdit_Click() Handles QAbtnEdit.Click
      Dim CurTag As iStdTag
      Dim NewTagFormToDisplay As DMVBLibB.fTagName
      Dim ResponseIndex As Integer

      '**************************************
      '* Edit selected tag in list
      '**************************************

      With QAlstMain
         If .SelectedIndex < 0 Then
            Exit Sub
         End If
         ResponseIndex = .SelectedIndex
         CurTag = CType(StdTags.Item(ResponseIndex), iStdTag)
         ' The same TagType 0 rule as Delete blocks editing.
         If CurTag.TagType = 0 Then
            LogError("PEI - Cannot edit this type of name.", kInfoType, kNotifyCurrentUser, True)
            Exit Sub
         End If
      End With
      NewTagFormToDisplay = New DMVBLibB.fTagName
      With NewTagFormToDisplay
         .StdTags = CType(StdTags.Clone(), iStdTags)
         ' The dialog edits the tag taken from StdTags, not a tag from the clone.
         .ActiveTag = CType(StdTags.Item(ResponseIndex), iStdTag)
         .Top = Application.Top
         .Left = Application.Left
      End With
      NewTagFormToDisplay.ShowDialog()
      If NewTagFormToDisplay.Cancelled Then
         Exit Sub
      Else
         'Mark enclosing record dirty
         gDirty = True
         ' Update query listbox entry
         CurTag = CType(StdTags.Item(ResponseIndex), iStdTag)
         ChangeTagItemInList(ResponseIndex, CurTag.Name) ' new text
         QAlstMain.ForcePropertyChangeNotificationsOnSelectedItems()

      End If
   End Sub
#End Region

#Region "Radio Button Click"

   Private Sub QArbtnPrimary_Change() Handles QArbtnPrimary.CheckedStatusChanged

      Dim tStdTag As iStdTag
      '*************************************************************************
      ' Set Ini and self item for setting primary or secondary (radio buttons)
      '*************************************************************************
      tStdTag = StdTags.Item(QAlstMain.SelectedIndex)

      ' Primary checked sets UseWithPrimary to True, and any other state sets it to False.
      If QArbtnPrimary.IsChecked Then
         tStdTag.UseWithPrimary = True
      Else
         tStdTag.UseWithPrimary = False
      End If
      ' Mark record dirty
      gDirty = True
      SetupCheckBox()
   End Sub

#End Region

#Region "Check Box Click"

   Private Sub QAchkboxAdmin_Change() Handles QAchkboxAdmin.Changed

      Dim tStdTag As iStdTag
      '********************************************
      '* setting lock flag and admin only flag
      '********************************************
      With QAchkboxAdmin
         tStdTag = StdTags.Item(QAlstMain.SelectedIndex)
         ' The check box state is stored as the tag's AdminOnly flag.
         tStdTag.AdminOnly = IIf(.IsChecked, True, False)
         ' Mark enclosing record dirty
         gDirty = True
      End With
   End Sub

#End Region

#Region "OK Button"

   Private Sub QAbtnOK_Click() Handles QAbtnOK.Click
      ' OK only closes the window; the tag changes were already written to StdTags as each control
      ' changed.
      Me.Close()
   End Sub

#End Region

End Class
