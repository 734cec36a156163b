' Shows a table editor with one tab for each table in the data regions of a Wordbill that are in
' the document, and each tab holds a ucTableFields control bound to its table. LoadData must run
' before the form is shown, because the form's Load event only sets the title and header image.
' LoadData stores the bill in m_oParentWordbill and fills tabSections. OK returns DialogResult OK,
' and Cancel closes the form without setting a result.
Imports ElriZa.Services.Logging

Friend Class fTableEditor

#Region "Constructor"
    Private ReadOnly _logger As ILogger
    Public Sub New()
        InitializeComponent()
        _logger = LoggerFactory.Create(Of fTableEditor)()
    End Sub
#End Region

#Region "Global Variables"
    ''' <summary>
    ''' Set by LoadData to the bill whose regions supply the tabs.
    ''' </summary>
    Private m_oParentWordbill As Wordbill = Nothing
#End Region


#Region " Form Events"
    Private Sub fWordBillSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "WordBill Table Editor"
        Me.lblHeader.Text = Me.Text

        Me.pbHeader.Image = My.Resources.Image_TableEdit
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Closing a modal form this way makes ShowDialog return Cancel.
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Try
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub
#End Region

#Region " Add DialogBox User Controls Controls "
    Private Sub AddTableFieldsControl(ByRef oTab As TabPage, oWordBillTable As WordBillTable)
        Try
            ' A tab that already holds a control is skipped, so each tab gets at most one
            ' ucTableFields.
            If IsNothing(oTab) Then Exit Sub

            'check if control has already been added
            If oTab.Controls.Count >= 1 Then Exit Sub

            Dim ucType As New ucTableFields
            With ucType
                .WordBillTable = oWordBillTable
                ' Filling the tab lets the control resize with the dialog.
                .Dock = DockStyle.Fill
            End With
            oTab.Controls.Add(ucType)
        Catch ex As Exception
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Success only when at least one tab was created. Regions not in the document add no
    ''' tabs, so a bill with none yields Failure. Any exception is rethrown wrapped as
    ''' DalteBexbillException.
    ''' </summary>
    Friend Function LoadData(ByRef oParentWordbill As Wordbill) As LEAPFunctionResult
        Dim lReturn As LEAPFunctionResult = LEAPFunctionResult.Failure
        Try
            Me.m_oParentWordbill = oParentWordbill
            For Each DataRegion As WordBillDataRegion In Me.m_oParentWordbill.DataRegions
                If DataRegion.IsInDocument Then
                    For Each Table As WordBillTable In DataRegion.Tables
                        Dim oTab As New TabPage
                        With oTab
                            .Text = Table.Heading
                            ' The tab's Tag keeps the table's Id so that code given only the tab
                            ' page can tell which table it shows.
                            .Tag = Table.Id
                        End With
                        AddTableFieldsControl(oTab, Table)
                        Me.tabSections.TabPages.Add(oTab)
                        oTab = Nothing
                    Next
                End If
            Next

            ' The count covers every tab on tabSections, so two regions in the document with 2 and
            ' 1 tables give 3 tabs.
            If Me.tabSections.TabCount > 0 Then
                lReturn = LEAPFunctionResult.Success
            End If
        Catch ex As Exception
            ' The original exception is kept as the inner exception.
            Throw New DalteBexbillException(ex.Message, ex)
        End Try
        Return lReturn
    End Function
#End Region


End Class
