Imports ElriZa.Services
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

Friend Class ucTableFields
    Const DRAG_FORMAT As String = "LanmeVo.WordBillPrintColumn"

    Private ReadOnly _logger As ILogger
    Private m_sDocVarNameItemised As String
    Private m_bShowItemisedOption As Boolean = True

    Sub New()
        InitializeComponent()
        _logger = LoggerFactory.Create(Of ucTableFields)()
    End Sub

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is loaded.
    ''' Boolean flag to determine window is still initializing even if form is visible
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if this instance is loaded; otherwise, <c>false</c>.
    ''' </value>
    Public Property IsLoaded As Boolean = False

    ''' <summary>
    ''' Gets or sets the word bill table.
    ''' </summary>
    ''' <value>
    ''' The word bill table.
    ''' </value>
    Public Property WordBillTable As WordBillTable

    Private Sub ucTableFields_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim oAllColumnDef As New List(Of WordBillPrintColumn)
        Dim lAvailableItems As IEnumerable(Of WordBillPrintColumn), lSelectedItems As IEnumerable(Of WordBillPrintColumn)

        Try
            'Build strongly typed list of column definitions for this table.
            'Turn XML into strongly typed object based on docvariable for all columns in Document
            For Each xColumn As XElement In Me.WordBillTable.AllColumns
                oAllColumnDef.Add(New WordBillPrintColumn(xColumn))
            Next

            'Available columns should only be derived from the one source of truth all columns.
            lAvailableItems = (From oRecord In oAllColumnDef Where oRecord.Display = False)
            ' Display splits the columns into two disjoint lists, so every column appears in
            ' exactly one list box and none is lost or duplicated.
            lSelectedItems = (From oRecord In oAllColumnDef Where oRecord.Display = True)

            'Load from all columns only based on display value
            LoadItemsIntoList(lbAvailable, lAvailableItems)
            LoadItemsIntoList(lbSelected, lSelectedItems)

            'Check State of Itemised option
            chkItemised.Checked = WordBillTable.Itemised
            'Show Reset option if they hold CTRL key
            cmdResetFormatting.Visible = My.Computer.Keyboard.CtrlKeyDown

            'Need to determine visibility of option to display itemised transactions
            If WordBillTable.Type <> WordbillDataRegionType.InvoiceDisplayItems Then
                ' The field starts True and is only ever cleared here, so the itemised option
                ' shows only for InvoiceDisplayItems tables.
                m_bShowItemisedOption = False
            End If

            chkItemised.Visible = m_bShowItemisedOption

            'Formatting options
            chkHighlightTotalRow.Checked = WordBillTable.ParentRegion.ParentWordbill.FormatTotalRow
            chkAutoFit.Checked = WordBillTable.ParentRegion.ParentWordbill.AutoFitConents

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ' Load errors are logged and shown, not rethrown, so the control still opens.
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Northwind", "")
        Finally
            oAllColumnDef = Nothing
            ' This is set in Finally, so IsLoaded is true even when loading failed and the lists
            ' are only partly filled.
            IsLoaded = True
        End Try


    End Sub

    ''' <summary>
    ''' Loads the fields into list items
    ''' </summary>
    ''' <param name="lbList">The listbox</param>
    ''' <param name="oItems">The list of items</param>
    Private Sub LoadItemsIntoList(lbList As ListBox, oItems As IEnumerable(Of WordBillPrintColumn))

        Try
            lbList.Items.Clear()
            lbList.BeginUpdate()
            lbList.DisplayMember = "ListTitle"

            ' Both lists are filled in ColumnOrder, but lbAvailable has Sorted set in the
            ' designer, so the available list ends up alphabetical by ListTitle and only the
            ' selected list keeps the stored order.
            For Each oColumn As WordBillPrintColumn In (From oRecord In oItems Order By oRecord.ColumnOrder)
                lbList.Items.Add(oColumn)
            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Northwind", "")
        Finally
            lbList.EndUpdate()

        End Try

    End Sub


    Private Sub lbSelected_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lbSelected.MouseDoubleClick
        cmdRemoveOne_Click(Nothing, Nothing)
    End Sub

    Private Sub lbSelected_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbSelected.SelectedIndexChanged
        ' SelectedItem is Nothing when the selection is cleared, for example during Remove in
        ' MoveItemUpDown.
        Dim oColumn As WordBillPrintColumn = sender.SelectedItem

        'Set field details if option selected.
        If Not IsNothing(oColumn) Then
            ' Positions are 1-based while SelectedIndex is 0-based, so the first row gets position
            ' 1. Save renumbers every column anyway.
            oColumn.SetNewPosition(sender.SelectedIndex + 1)
        End If

        pgField.SelectedObject = oColumn
    End Sub


    ''' <summary>
    ''' Moves all of selected field from one list to another.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdSelectAll_Click(sender As Object, e As EventArgs) Handles cmdSelectAll.Click

        MoveAllItems(lbAvailable, lbSelected)

    End Sub

    ''' <summary>
    ''' Removes all of selected field from one list to another.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdRemoveAll_Click(sender As Object, e As EventArgs) Handles cmdRemoveAll.Click

        MoveAllItems(lbSelected, lbAvailable)

    End Sub

    ''' <summary>
    ''' Moves one selected field from one list to another.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdSelectOne_Click(sender As Object, e As EventArgs) Handles cmdSelectOne.Click

        MoveSelectedItems(lbAvailable, lbSelected)

    End Sub

    ''' <summary>
    ''' Removes one selected field from one list to another.
    ''' </summary>
    ''' <param name="sender">The sender.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdRemoveOne_Click(sender As Object, e As EventArgs) Handles cmdRemoveOne.Click
        MoveSelectedItems(lbSelected, lbAvailable)

    End Sub

    ''' <summary>
    ''' Moves all of the ListBox selected items.
    ''' </summary>
    ''' <param name="oSourceList">The source list.</param>
    ''' <param name="oTargetList">The target list.</param>
    Private Sub MoveAllItems(ByRef oSourceList As ListBox, ByRef oTargetList As ListBox)

        Try

            oSourceList.BeginUpdate()
            oTargetList.BeginUpdate()

            'Add items from one list to another.
            For Each oColumn As WordBillPrintColumn In oSourceList.Items
                ' Items are appended in the source order. The source is cleared only after the
                ' loop, because changing Items inside For Each would throw.
                oTargetList.Items.Add(oColumn)

            Next

            'Remove added items from original list
            oSourceList.Items.Clear()

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Northwind", "")
        Finally
            oSourceList.EndUpdate()
            oTargetList.EndUpdate()

        End Try

    End Sub

    ''' <summary>
    ''' Moves the selected items.
    ''' </summary>
    ''' <param name="oSourceList">The source list.</param>
    ''' <param name="oTargetList">The target list.</param>
    Private Sub MoveSelectedItems(ByRef oSourceList As ListBox, ByRef oTargetList As ListBox)

        Try
            If oSourceList.SelectedItems.Count = 0 Then Exit Sub
            oSourceList.BeginUpdate()
            oTargetList.BeginUpdate()

            ' Only the single SelectedItem moves, and it is appended to the end of the target.
            ' When the target is lbAvailable, the Sorted setting places it alphabetically instead.
            oTargetList.Items.Add(oSourceList.SelectedItem)
            oSourceList.Items.Remove(oSourceList.SelectedItem)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Northwind", "")
        Finally
            oSourceList.EndUpdate()
            oTargetList.EndUpdate()

        End Try

    End Sub

    Private Sub lbAvailable_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lbAvailable.MouseDoubleClick
        cmdSelectOne_Click(Nothing, Nothing)
    End Sub

    Private Sub lbAvailable_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbAvailable.SelectedIndexChanged
        ' The property grid shows only selected columns, so selecting an available field clears
        ' it.
        pgField.SelectedObject = Nothing
    End Sub


#Region "List Ordering"
    Private Enum MoveDirection
        Down = 0
        Up = 1
    End Enum

    ''' <summary>
    ''' Handles the Click event of the cmdMoveUp control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdMoveUp_Click(sender As Object, e As EventArgs) Handles cmdMoveUp.Click
        MoveItemUpDown(MoveDirection.Up)

    End Sub

    ''' <summary>
    ''' Handles the Click event of the cmdMoveDown control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdMoveDown_Click(sender As Object, e As EventArgs) Handles cmdMoveDown.Click
        MoveItemUpDown(MoveDirection.Down)

    End Sub

    ''' <summary>
    ''' Moves the item up down.
    ''' </summary>
    ''' <param name="oDirection">The o direction.</param>
    Private Sub MoveItemUpDown(oDirection As MoveDirection)
        Dim iCurrentPosition As Integer = 0
        ' The item is captured before Remove, because removing it clears the list box selection.
        Dim oColumn As WordBillPrintColumn = lbSelected.SelectedItem

        Try
            ' Exit if no items are selected
            If lbSelected.SelectedItems.Count = 0 Then
                MsgBox(String.Format("Please select an item to move {0}", oDirection.ToString.ToLower), MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Exit Sub
            End If

            ' These guards keep the insert index in range. Moving down from the last row or up
            ' from row 0 would otherwise give an index of Count or -1.
            If oDirection = MoveDirection.Up And lbSelected.SelectedIndex = 0 Then 'First item in the list
                MsgBox("The item is at the top of the list", MsgBoxStyle.Information, My.Application.Info.Title)
                Exit Sub
            ElseIf oDirection = MoveDirection.Down And lbSelected.SelectedIndex = lbSelected.Items.Count - 1 Then 'last item
                MsgBox("The item is at the bottom of the list", MsgBoxStyle.Information, My.Application.Info.Title)
                Exit Sub
            End If

            'Need to determine new grid position based on current grid position and move direction.
            Select Case oDirection
                Case MoveDirection.Down
                    iCurrentPosition = lbSelected.SelectedIndex + 1
                Case MoveDirection.Up
                    iCurrentPosition = lbSelected.SelectedIndex - 1 'Move item up the list
            End Select

            'restored to selected state
            lbSelected.Items.Remove(oColumn)
            ' After Remove the list has one fewer item, and the new index is still valid. With 5
            ' items, moving index 3 down leaves 4 items and inserts at 4, which is the end.
            lbSelected.Items.Insert(iCurrentPosition, oColumn)
            ' Reselecting raises SelectedIndexChanged, which refreshes the property grid and the
            ' column's position.
            lbSelected.SelectedIndex = iCurrentPosition

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "Northwind", "")
        End Try

    End Sub

    ''' <summary>
    ''' Saves the user selections.
    ''' </summary>
    ''' <returns>
    ''' Result of save.
    ''' </returns>
    Public Function SaveUserSelections(ByRef oWordbillXML As XElement) As LEAPFunctionResult
        ' This is passed ByRef to both SetPrintColumnDetails calls, so numbering continues across
        ' them. With 3 selected and 2 available columns, the selected get 1 to 3 and the available
        ' get 4 and 5.
        Dim iPositionIndex As Integer = 1 'Start dataregion at 1

        Dim oResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oWordBill As XElement = Nothing, oSectionTable As XElement = Nothing
        Try
            'Update WordbillTable and apply changes to xml
            If m_bShowItemisedOption Then
                ' When the option is hidden, the loaded Itemised value is kept, and it is still
                ' written to Wordbill_Itemised below.
                Me.WordBillTable.Itemised = chkItemised.Checked
            End If

            'Apply changes to XML
            Select Case WordBillTable.Type
                Case WordbillDataRegionType.FeeSummary
                    oWordBill = (From x In oWordbillXML.Elements("Invoice_FeeSummary")).FirstOrDefault
                Case WordbillDataRegionType.SectionSummary
                    oWordBill = (From x In oWordbillXML.Elements("Section_Summary")).FirstOrDefault
                Case Else
                    ' Display-item sections are found by matching the child element's GUID
                    ' attribute to the table's SectionId.
                    oWordBill = (From x In oWordbillXML.Elements("Invoice_DisplayItems").Elements Where x.@GUID = WordBillTable.SectionId.ToString).FirstOrDefault
            End Select

            ' A missing section leaves the result as Failure without changing the XML.
            If IsNothing(oWordBill) Then Exit Try

            oSectionTable = (From x In oWordBill.Elements("Print_Columns")).FirstOrDefault
            If IsNothing(oSectionTable) Then Exit Try

            'This will go to remove all.
            WordBillTable.AllColumns.Remove()

            'Repopulate from list
            WordBillTable.AllColumns = WordBillTable.AllColumns.Concat(SetPrintColumnDetails(lbSelected.Items, True, iPositionIndex))
            ' Selected columns are written first, so displayed columns always take the lowest
            ' positions, in list box order.
            WordBillTable.AllColumns = WordBillTable.AllColumns.Concat(SetPrintColumnDetails(lbAvailable.Items, False, iPositionIndex))

            ' RemoveAll clears both the child elements and the attributes of Print_Columns before
            ' the rebuilt columns are added.
            oSectionTable.RemoveAll()

            oSectionTable.Add(WordBillTable.AllColumns)
            mXML.AddOrChangeElement(oWordBill, "Wordbill_Itemised", WordBillTable.Itemised.ToString)

            'Save the document formatting options
            WordBillTable.ParentRegion.ParentWordbill.FormatTotalRow = chkHighlightTotalRow.Checked
            WordBillTable.ParentRegion.ParentWordbill.AutoFitConents = chkAutoFit.Checked

            oResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ' The message and inner exception are kept, but callers only see
            ' DalteBexbillException.
            Throw New DalteBexbillException(ex.Message, ex)
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Sets the print column details.
    ''' </summary>
    ''' <param name="oItems">The o items.</param>
    ''' <param name="bDisplay">if set to <c>true</c> [b display].</param>
    ''' <param name="iPositionIndex">Index of the i position.</param>
    ''' <returns></returns>
    Private Function SetPrintColumnDetails(oItems As ListBox.ObjectCollection, bDisplay As Boolean, ByRef iPositionIndex As Integer) As IEnumerable(Of XElement)

        Dim oColumns As New List(Of XElement)

        'Cycle through each fields and store print order information in the XML
        For Each oColumn As WordBillPrintColumn In oItems
            ' Display is taken from the list the column is in, not from its earlier value.
            oColumn.Display = bDisplay
            oColumn.SetNewPosition(iPositionIndex)
            oColumns.Add(oColumn.ToXML)

            'Increase index of position
            iPositionIndex += 1
        Next

        Return oColumns

    End Function


    ''' <summary>
    ''' Handles the Click event of the cmdResetFormatting control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="EventArgs"/> instance containing the event data.</param>
    Private Sub cmdResetFormatting_Click(sender As Object, e As EventArgs) Handles cmdResetFormatting.Click
        WordBillTable.ResetTableFormatting()
    End Sub

#End Region

End Class
