Imports EvtaTra

Partial Public Class fTagName

   Public HndlEvents As Boolean
   Public Cancelled As Boolean
   Public StdTags As iStdTags

   Public ActiveTag As iStdTag
   Public OrigStdTags As iStdTags

   Dim gForDetail As Boolean

   Private gDMProductCodeName As String
   Private gEditing As Boolean


   Private Sub Form_Initialize() Handles Me.Initialized
      gDMProductCodeName = Application.ProductCodeName
      HndlEvents = True
      HndlFormStatesEnabled = False
   End Sub


   Private Sub QAbtnCancel_Click() Handles QAbtnCancel.Click
      ' The caller reads Cancelled after ShowDialog; any value other than True counts as accepted.
      Me.Cancelled = True
      Me.Close()
   End Sub


#Region "Onload"

   Private Sub QAwndTagName_Initialize() Handles Me.Initialized

      Me.LayoutRoot.Name = "fTagName"
      Me.QAwndTagName_GotFocus()

   End Sub
#End Region

#Region "GotFocus"

   Private Sub QAwndTagName_GotFocus()

      ' Setup runs only while HndlEvents is True; Form_Initialize sets it to True.
      If HndlEvents Then

         gEditing = True

         ' With no ActiveTag the form is in create mode: gEditing stays False and the name box
         ' binds to a new tag, which OK names and the caller adds.
         If ActiveTag Is Nothing Then

            gEditing = False
            Me.Title = "New Tag"
            ActiveTag = New iStdTag
            Me.DataContext = ActiveTag

         Else

            Me.Title = "Edit Tag"
            Me.DataContext = ActiveTag


         End If
      End If

   End Sub
#End Region

#Region "EnableButtons"

   Private Sub EnableButtons()

      QAbtnOK.IsEnabled = True

   End Sub

#End Region

#Region "Button Clicks"

   Private Sub QAbtnOK_Click() Handles QAbtnOK.Click

      ' Blank tag (personal) name is not allowed
      ' check if new tag name existing
      If Not CContentCheck(QAtxtName) Then
         Exit Sub
      End If
      ActiveTag.Name = QAtxtName.Text
      Me.Close()

   End Sub
#End Region

End Class
