' Shows a dialog where the user names a section and picks one of seven totals, then builds a field
' string from both through ReturnSectionFieldName. The list labels say "Tax" when
' mCommon.ConnectedToUKServer is true and "GST" otherwise, but the internal field names do not
' change. On a valid OK the string is stored in FieldToBeInserted and the dialog returns OK, so
' callers should read that property only after an OK result.
Imports ElriZa.Services.Logging

Public Class fInsertSectionInfo

#Region "Constructor"
    Private ReadOnly _logger As ILogger
    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent() here
        _logger = LoggerFactory.Create(Of fInsertSectionInfo)()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' Stays empty unless cmdOK_Click gets past both checks and builds the field string.
    ''' </summary>
    Public Property FieldToBeInserted As String = String.Empty
#End Region

#Region "Events"
    Private Sub fInsertSectionInfo_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim sTaxType As String = "GST"
        If mCommon.ConnectedToUKServer() Then
            sTaxType = "Tax"
        End If

        Me.Text = "Insert Section Information"
        Me.pbHeader.Image = My.Resources.Image_TableAdd
        Me.lblHeader.Text = "Section Information"

        With Me.cmbSectionField
            ' The order of these items must match the Select Case indexes in cmdOK_Click, so
            ' reorder both together.
            .Items.Add(String.Format("Total Excluding {0}", sTaxType))
            .Items.Add(String.Format("Total Including {0}", sTaxType))
            .Items.Add(String.Format("Total {0}", sTaxType))
            .Items.Add(String.Format("Total Fees Including {0}", sTaxType))
            .Items.Add(String.Format("Total Fees Excluding {0}", sTaxType))
            .Items.Add(String.Format("Total Disbursments Including {0}", sTaxType))
            .Items.Add(String.Format("Total Disbursments Excluding {0}", sTaxType))

            ' Preselects the first total, so the field check passes unless the combo's text is
            ' cleared.
            .SelectedIndex = 0
        End With

    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim sFieldName As String = String.Empty
        ' Trimming makes a name of only spaces count as empty.
        Dim sSectionName As String = Trim$(Me.txtSectionName.Text)
        Try
            'check if section name is not empty
            If String.IsNullOrEmpty(sSectionName) Then
                MsgBox("Please enter a section name", vbExclamation + vbOKOnly, My.Application.Info.Title)
                Exit Sub
            End If

            If String.IsNullOrEmpty(Me.cmbSectionField.Text) Then
                MsgBox("Please select a field", vbExclamation + vbOKOnly, My.Application.Info.Title)
                Exit Sub
            End If

            ' Maps the list position to a fixed name, for example index 1 ("Total Including GST"
            ' or "Total Including Tax") gives "Total_IncTax"; any index outside 0 to 6 leaves
            ' sFieldName empty.
            Select Case Me.cmbSectionField.SelectedIndex
                Case 0
                    sFieldName = "Total_ExTax"
                Case 1
                    sFieldName = "Total_IncTax"
                Case 2
                    sFieldName = "Total_Tax"
                Case 3
                    sFieldName = "Total_Fee_IncTax"
                Case 4
                    sFieldName = "Total_Fee_ExTax"
                Case 5
                    sFieldName = "Total_Disb_IncTax"
                Case 6
                    sFieldName = "Total_Disb_ExTax"
            End Select

            Me.FieldToBeInserted = ReturnSectionFieldName(sSectionName, sFieldName)
            ' Each failed check exits before this line, so the dialog stays open with no result.
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            ' The error is logged and shown, and the dialog stays open with FieldToBeInserted
            ' unchanged.
            _logger.[Error](ex)
            ElriZa.Services.Utils.ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

#End Region

End Class
