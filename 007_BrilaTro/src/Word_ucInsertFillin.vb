' Inserts a Word FILLIN field at the current selection, built from a prompt and a default answer
' typed into this user control. It then tells the matching tracked document that its fields have
' changed. The insert button calls PerformAction, which takes the target document from the parent
' insert control, checks the selection range, adds the field and locks it. The tracked document is
' found through a GUID stored in a custom XML part. Load must run first, because it creates the
' logger that PerformAction uses.
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Word
Imports ElriZa.Services.ContentControls
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports ElriZa.Content.Interop
Imports BrilaTro.OfficeApplications.Word

Friend Class Word_ucInsertFillin

    Private _logger As ILogger
    Private ReadOnly Property ParentInsertField As ucInsert
        Get
            ' Resolved from Me.Parent on every access, so PerformAction always reads the parent's
            ' current WordDocument.
            Return My.UserControls.UserControls.GetUserControlInsert(Me.Parent)
        End Get
    End Property

    Private Sub Word_ucInsertFillin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        _logger = LoggerFactory.Create(NameOf(Word_ucInsertFillin))
        Dim toolTip1 As New ToolTip()
        Dim sToolTip As String = My.Resources.ToolTipText_InsertFillin

        Try
            ThemeColor.SetPrimaryButtonColor(cmdInsert)
            pbHeader.Image = My.Resources.Image_Fillin

            toolTip1.AutoPopDelay = LEAP_TOOLTIP_DELAY
            toolTip1.ToolTipTitle = "Insert Fill-in"
            toolTip1.SetToolTip(Me.lblHeader, sToolTip)
            toolTip1.SetToolTip(Me.pbHeader, sToolTip)

            IsNothing(Word.WordApplication)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    '''   Performs and action for this object
    ''' </summary>
    ''' <remarks></remarks>
    Friend Function PerformAction() As LEAPFunctionResult
        ' Starts as Failure, and only the branch with a found tracked document sets Success. A
        ' blank prompt, a thrown error or a missing document all return Failure.
        PerformAction = LEAPFunctionResult.Failure

        Dim oCustomPart As Microsoft.Office.Core.CustomXMLPart
        Dim oField As Field
        Dim oTalveRexument As TalveRexument = Nothing
        Dim oRange As Object

        Try
            ' The check is made on the trimmed prompt, so whitespace-only input shows message 21
            ' and leaves the result at Failure.
            If Trim(txtPrompt.Text) = "" Then
                CallMessages(21)
                Exit Try
            End If

            oRange = ParentInsertField.WordDocument.Range(
                ParentInsertField.WordDocument.Application.Selection.Start,
                ParentInsertField.WordDocument.Application.Selection.End)

            ' If this validation throws, no field is added and the Catch block reports the error.
            FieldInsertionRangeValidator.ValidateMergefieldInsertionRange(CType(oRange, Range))

            ' The field code is the prompt and the trimmed answer, each passed through
            ' EncloseInQuotes and joined by the \d switch, which Word uses as the FILLIN default
            ' response; the prompt itself is not trimmed, and True preserves formatting.
            oField = ParentInsertField.WordDocument.Fields.Add(
                oRange,
                WordFieldTypes.wdFieldFillIn,
                Extension.EncloseInQuotes(txtPrompt.Text) & " \d " & Extension.EncloseInQuotes(Trim(txtAnswer.Text).ToString),
                True)

            ParentInsertField.WordDocument.Application.ActiveWindow.View.ShowFieldCodes = True
            ParentInsertField.WordDocument.Application.ActiveWindow.View.ShowFieldCodes = False

            ' The custom part is read from Word.ActiveDocument rather than from the parent's
            ' WordDocument.
            oCustomPart = WordCustomPart.LEAPWordCustomPartTools.GetCustomPartByNameSpaceUri(Word.ActiveDocument, "http://LEAPWordCustomPart.com")

            oTalveRexument = WordMiscellaneous.GetDocumentFromCollection(WordCustomPart.LEAPWordCustomPartTools.ReadElementValue(oCustomPart, "LEAP_GUID"))

            ' If no tracked document matches the GUID, the field stays in the document unlocked
            ' and the result stays Failure.
            If Not oTalveRexument Is Nothing Then
                'Invalidate the document's fields upon inserting or deleting a field.
                oTalveRexument.InvalidateDocumentFields()

                'set field to not updatable
                oField.Locked = True

                PerformAction = LEAPFunctionResult.Success
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try

        oRange = Nothing

        ' This runs after the Try block, so it also applies when an exception was caught.
        If PerformAction = 0 Then
            txtPrompt.Text = ""
            txtAnswer.Text = ""
        End If

        _logger.Debug("InsertFillin PerformAction: " & PerformAction.ToString())

    End Function

    Private Sub cmdInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInsert.Click
        PerformAction()
    End Sub

End Class
