' Hosts a tabbed insert pane whose child views all receive the same InsertPaneSettings instance
' when Load runs. Before the pane closes, CanClose gathers pending items from the ask, function
' and conditional views and asks the user what to do. Depending on the answer it saves those views
' in order, discards their changes, or keeps the pane open.
Imports ElriZa.Content.Contracts
Imports ElriZa.Services.Logging
Public Class ucInsertPane
  Public Property InsertPaneData As New InsertPaneSettings
  Public Property AllowDefaultFields As Boolean = True
  Public Property WordDocument As Object
  Private _logger As ILogger

  ''' <summary>
  ''' Builds one entry per view that reports pending work, skipping blank results, so an empty list
  ''' means nothing is pending.
  ''' </summary>
  Private Function GetListOfUnsavedItems() As List(Of String)
    Dim itemList = New List(Of String)
    Dim unsavedItem = UcInsertAskView1.GetUnsavedItem()
    If unsavedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(unsavedItem) Then
      itemList.Add(unsavedItem)
    End If
    unsavedItem = UcInsertFunctionView1.GetUnsavedItem
    If unsavedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(unsavedItem) Then
      itemList.Add(unsavedItem)
    End If
    unsavedItem = UcInsertConditionalField1.GetUnsavedItem()
    If unsavedItem IsNot Nothing AndAlso Not String.IsNullOrEmpty(unsavedItem) Then
      itemList.Add(unsavedItem)
    End If
    Return itemList
  End Function

  Private Sub DiscardChanges()
    UcInsertAskView1.DiscardChanges()
    UcInsertFunctionView1.DiscardChanges()
    UcInsertConditionalField1.DiscardChanges()
  End Sub

  Public Function HasUnsavedItems() As Boolean
    Return (GetListOfUnsavedItems.Count > 0)
  End Function
  Private Sub tabInsertStuff_Selected(sender As Object, e As TabControlEventArgs) Handles tabInsertStuff.Selected
    If e.TabPage.Name = "tpField" Then
      ' Clears the preview each time the field tab is selected; the tab's first control must be a
      ' ucInsertFieldView or the cast throws.
      CType(e.TabPage.Controls(0), ucInsertFieldView).txtPreviewFieldValue.Text = String.Empty
    End If
  End Sub

  Private Async Sub ucInsert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    _logger = LoggerFactory.Create("ucInsertPane")
    _logger.Debug("****ucInsertPane Load Event*****")
    ' One settings object is shared, so a change made through one view is visible to the others.
    UcInsertFieldView2.InsertPaneData = _InsertPaneData
    UcInsertFieldView2.Mode = InsertFieldMode.Normal
    UcInsertFieldView2.InitializeUserControl()
    UcInsertFieldView3.InsertPaneData = _InsertPaneData
    UcInsertFieldView3.Mode = InsertFieldMode.Signature
    UcInsertFieldView3.InitializeUserControl()
    UcInsertRepeatingSection1.InsertPaneData = _InsertPaneData
    UcInsertAskView1.InsertPaneData = _InsertPaneData
    UcInsertFunctionView1.InsertPaneData = _InsertPaneData
    UcInsertConditionalField1.InsertPaneData = _InsertPaneData
    If (My.WordSettings.ShowConditionalFields = False) Then
      tabInsertStuff.TabPages.Remove(tpConditional)
    End If

    ' The unbound field tab is removed on every load, whatever the settings say.
    tabInsertStuff.TabPages.Remove(tpInsertUnboundField)
    ' Taken from the normal-mode field view after it has been initialized above.
    InsertPaneData.ZendaLio = UcInsertFieldView2.UcJsPathList1.ZendaLio

  End Sub

   ''' <summary>
   ''' Stops at the first failed save, so views saved earlier stay saved when False is returned.
   ''' </summary>
   Private Async Function SaveUnsavedItems() As Task(Of Boolean)
    If UcInsertAskView1.Save() = False Then
      Return False
    End If
    If Await UcInsertFunctionView1.Save() = False Then
      Return False
    End If
    If Not UcInsertConditionalField1.Save() Then
      Return False
    End If
    Return True
  End Function


  Public Async Function CanClose() As Task(Of Boolean)
    Dim itemList As List(Of String) = GetListOfUnsavedItems()
    If itemList.count = 0 Then
      Return True
    End If
    Dim result As DialogResult
    Using unsavedItems = New fPromptSaveQuestionFunctionAndConditional(itemList)
      result = unsavedItems.ShowDialog
    End Using
    ' Yes closes only if every save succeeds, No discards and closes, and any other answer, such
    ' as Cancel, keeps the pane open.
    Select Case result
      Case DialogResult.Yes
        Return Await SaveUnsavedItems()
      Case DialogResult.No
        DiscardChanges()
        Return True
      Case Else
        Return False
    End Select
  End Function


End Class
