Imports BrilaTro.Tools.CardHelper
Imports BrilaTro.Tools.DatabaseHelper
Imports BrilaTro.Tools.Enum
Imports BrilaTro.Tools.FileSystem
Imports BrilaTro.Tools.IOHelper
Imports BrilaTro.Tools.LogFile
Imports BrilaTro.Tools.Loops
Imports BrilaTro.Tools.LanmeVo
Imports BrilaTro.Tools.PDFPrinting
Imports BrilaTro.Tools.RegistryHelper
Imports BrilaTro.Tools.StatusForm
Imports BrilaTro.Tools.StatusForm.SimpleActivityTimer
Imports BrilaTro.Tools.StringBuilderEx
Imports BrilaTro.Tools.UICustom
Imports BrilaTro.Tools.WindowsUser
Imports BrilaTro.Tools.XML
Imports BrilaTro.OfficeApplications.Excel
Imports BrilaTro.OfficeApplications.PowerPoint
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.OfficeApplications.Word.Activation
Imports BrilaTro.OfficeApplications.Word.Assist
Imports BrilaTro.OfficeApplications.Word.Document
Imports BrilaTro.OfficeApplications.Word.Document.CheckIn
Imports BrilaTro.OfficeApplications.Word.Document.Merge
Imports BrilaTro.OfficeApplications.Word.Document.ModeControl
Imports BrilaTro.OfficeApplications.Word.Document.Open
Imports BrilaTro.OfficeApplications.Word.Document.OpenContainer
Imports BrilaTro.OfficeApplications.Word.Email
Imports BrilaTro.OfficeApplications.Word.HelpSystem
Imports BrilaTro.OfficeApplications.Word.Protect
Imports BrilaTro.OfficeApplications.Word.SlipSheet
Imports BrilaTro.OfficeApplications.Word.Table
Imports BrilaTro.OfficeApplications.Word.Template
Imports BrilaTro.[Public]
Imports LanmeVo
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports ElriZa.Utilities.TextUtilities
Imports ElriZa.Utilities.GuidUtilities
Imports ElriZa.Services.Utils
Imports ElriZa.Services.DI
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Contracts.Models

Public Module Global_mMiscellaneous

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(Global_mMiscellaneous))

    ''' <summary>
    ''' On Error Resume Next means a failing MsgBox never raises to the caller. A number outside 0
    ''' to 58 shows nothing.
    ''' </summary>
    Public Sub CallMessages(iMessage As Long)
        On Error Resume Next

        Select Case iMessage
            ' Each case shows one fixed message as an information box forced to the foreground,
            ' titled with the application name. Callers pass the number, so existing numbers must
            ' keep their meaning.
            Case 0                                      '= "There is no BODY Bookmark"
                MsgBox("The " & Extension.EncloseInQuotes("BODY") & " bookmark does not exist", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 1                                      'The bookmark cannot extend to a document range
                MsgBox("The " & Extension.EncloseInQuotes("BODY") & " bookmark must not be an empty range", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 2                                      '=  "There are no Document Types for this document"
                MsgBox("There are no Document Types for this document", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 3                                      '= "The Document Type file does not exist"
                MsgBox("The Document Type file does not exist", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 4                                      '= "There are no ASK fields in the current document"
                MsgBox("There are no ASK fields in the current document", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 5                                      '=  "Please provide a brief description"
                MsgBox("Please provide a brief description", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 6                                      '="PDF filename cannot be empty."
                MsgBox("PDF filename cannot be empty.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 7                                      '= "PDF filename cannot contain the characters \ / : * ? <<chr>>34 < > |"
                MsgBox("PDF filename cannot contain the characters \ / : * ? " & Chr(34) & " < > |", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 8                                      '= "This attachment is already in the selected attachments list"
                MsgBox("This attachment is already in the selected attachments list", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 9                                      '= "Please ensure a valid FROM date is entered in the format ""dd/MM/yyyy"""
                MsgBox("Please ensure a valid FROM date is entered in the format " & Extension.EncloseInQuotes("dd/MM/yyyy"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 10                                     '= "Please ensure a valid TO date is entered in the format ""dd/MM/yyyy"""
                MsgBox("Please ensure a valid TO date is entered in the format " & Extension.EncloseInQuotes("dd/MM/yyyy"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 11                                     '= "The attachments list could not be found"
                MsgBox("The attachments list could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            ' Cases 12 to 14 repeat the text of 9 to 11, and 53 repeats 52. Callers may use either
            ' number of a pair.
            Case 12                                     '= "Please ensure a valid FROM date is entered in the format ""dd/MM/yyyy"""
                MsgBox("Please ensure a valid FROM date is entered in the format " & Extension.EncloseInQuotes("dd/MM/yyyy"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 13                                     '= "Please ensure a valid TO date is entered in the format ""dd/MM/yyyy"""
                MsgBox("Please ensure a valid TO date is entered in the format " & Extension.EncloseInQuotes("dd/MM/yyyy"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 14                                     '= "The attachments list could not be found"
                MsgBox("The attachments list could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 15                                     '= "This attachment is already within the selected attachments list"
                MsgBox("This attachment is already within the selected attachments list", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 16                                     '= "Bookmark must not be an empty string"
                MsgBox("Bookmark must not be an empty string", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 17                                     '= "Bookmark must not contain spaces"
                MsgBox("Bookmark must not contain spaces", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 18                                     '= "Default answer must not be an empty string"
                MsgBox("Default answer must not be an empty string", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 19                                     '= "Bookmark may only contain alpha characters"
                MsgBox("Bookmark may only contain alpha characters", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 20                                     ' = "You must open the precedent in ""Modify Mode"" to open calculations"
                MsgBox("You must open the precedent in " & Extension.EncloseInQuotes("Modify Mode") & " to open calculations", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 21                                     ' = "Fillin prompt must not be an empty string"
                MsgBox("Fillin prompt must not be an empty string", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 22                                     ' = "Please provide a reason for modifying this precedent"
                MsgBox("Please provide a reason for modifying this precedent", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 23                                     ' = "The matters file does not exist"
                MsgBox("The matters file does not exist", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 24                                     ' = "The matter must contain a multiple number of cards or files of a particular type before Multiple Print can be used"
                MsgBox("The matter must contain a multiple number of cards or files of a particular type before Multiple Print can be used", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 25                                     ' = "Please select a valid email address"
                MsgBox("Please select a valid email address", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 26                                     ' = "The email addresses could not be found"
                MsgBox("The email addresses could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 27                                     ' = "Could not create preview attachment"
                MsgBox("Could not create preview attachment", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 28                                     ' = "Please use the buttons provided to send or cancel the email operation"
                MsgBox("Please use the buttons provided to send or cancel the email operation", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 29                                     ' = "Document filename name cannot be empty."
                MsgBox("Document filename name cannot be empty.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 30                                     ' = "The staff members email address list could not be found"
                MsgBox("The staff members email address list could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 31                                     ' = "Precedent filename name cannot be empty."
                MsgBox("Precedent filename name cannot be empty.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 32                                     '= "The XML fax number list could not be found"
                MsgBox("The XML fax number list could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 33                                     '= "No fax numbers could be found for this matter"
                MsgBox("No fax numbers could be found for this matter", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 34                                     '= "No field data exists for this matter"
                MsgBox("No field data exists for this matter", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 35                                     '= "The XML file containing the field data does not exist"
                MsgBox("The XML file containing the field data does not exist", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 36                                     '= "The matter file from " & PublicInformation.ApplicationName & " does not exist"
                ' Messages that name the application read PublicInformation.ApplicationName. The
                ' box title uses My.AutomationSettings.ApplicationName.
                MsgBox(String.Format("The matter file from {0} does not exist", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 37                                     ' = "The precedent cannot be given the filename ""NEW"""
                MsgBox("The precedent cannot be given the filename " & Extension.EncloseInQuotes("NEW"), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 38                                     ' = "Please press the ""Update"" button on the " & PublicInformation.ApplicationName & " Ribbon to merge the document and try again"
                MsgBox("Please press the " & Extension.EncloseInQuotes("Update") & " button on the " & PublicInformation.ApplicationName & " Ribbon to merge the document and try again", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 39                                     ' = "This document is not recognised as a " & PublicInformation.ApplicationName & " document"
                MsgBox(String.Format("This document is not recognised as a {0} document", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 40                                     '= "You should place the insertion point where you want the enclosures label to go." & vbCrLf & "A selection of more than one character is not allowed."
                ' This is the only message whose title is fixed text rather than the application
                ' name.
                MsgBox("You should place the insertion point where you want the enclosures label to go." & vbCrLf & "A selection of more than one character is not allowed.", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, "Insert LEAP Enclosures Text")
            Case 41                                     ' = "A Precedent cannot be sent by email in Modify Mode"
                MsgBox("A Precedent cannot be sent by email in Modify Mode", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 42                                     ' = "Timed out waiting for a response from " & PublicInformation.ApplicationName
                MsgBox(String.Format("Timed out waiting for a response from {0}", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 43                                     ' = LEAP returned an invalid DocumentCodeUnique or Action
                MsgBox(String.Format("{0} returned an invalid DocumentCodeUnique or Action", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case LEAP_DIDNT_RETURN_EXPECTED_ATTACHMENTS ' = LEAP did not return the expected LEAP attachments
                MsgBox(String.Format("{0} did not return the expected {1} attachments", PublicInformation.ApplicationName, PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case LEAP_DIDNT_WRITE_ATTACHMENT_TO_DISK ' = LEAP did not write the attachment to disk, please try to open this document in LEAP before trying again
                MsgBox(String.Format("{0} did not write the attachment to disk", PublicInformation.ApplicationName) & vbCrLf & String.Format("Please try to open this document in {0} before trying again", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case LEAP_DIDNT_WRITE_ATTACHMENT_MERGE_FILE_TO_DISK ' = LEAP did not write the attachment merge file to disk
                MsgBox(String.Format("{0} did not write the attachment merge file to disk", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 47                                     ' = "An permission error has been encountered while trying the delete the temporary working files in ..doc\LEAPAttachments\Validated, please ensure you have the appropriate access rights and that this directory is not currently open with Windows file explorer"
                MsgBox("An permission error has been encountered while trying the delete the temporary working files in " & Extension.EncloseInQuotes("...doc\LEAPAttachments\Validated") & vbCrLf & "please ensure you have the appropriate access rights and that this directory is not currently open with Windows file explorer", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 48                                     ' = "No email address recipients specified"
                MsgBox("No email address recipients specified", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 49                                     ' = "Could not connect to Microsoft Outlook"
                MsgBox("Could not connect to Microsoft Outlook", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 50                                     '= "The Leap Outlook Automation component is not ready, please close and reopen Outlook and try to send the email again"
                MsgBox(String.Format("The {0} Outlook Automation component is not ready", PublicInformation.ApplicationName) & vbCrLf & "Please close and reopen Outlook and try to send the email again", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 51                                     ' = "Outlook is running under a different profile than " & PublicInformation.ApplicationName & " expected"
                MsgBox(String.Format("Outlook is running under a different profile than {0} expected", PublicInformation.ApplicationName), MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 52                                     ' = "Could not create fax because the PDF document could not be found"
                MsgBox("Could not create fax because the PDF document could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 53                                     ' = "Could not create fax because the PDF document could not be found"
                MsgBox("Could not create fax because the PDF document could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 54                                     ' = "Could not create merged PDF because the PDF document could not be found"
                MsgBox("Could not create merged PDF because the PDF document could not be found", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 55                                     ' = "This function is only available to documents marked as a ""Fax"" type" & vbCrLf & "Change the ""Document Type"" within the document properties section of LEAP"
                MsgBox("This function is only available to documents marked as a " & Extension.EncloseInQuotes("Fax") & " type" & vbCrLf & "Change the " & Extension.EncloseInQuotes("Document Type") & " within the document properties section of LEAP", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 56                                     ' = "A precedent cannot be sent by fax in ""Modify Mode""" & vbCrLf & "Open the precedent in ""Normal Mode"" to send the fax"
                MsgBox("A precedent cannot be sent by fax in " & Extension.EncloseInQuotes("Modify Mode") & vbCrLf & "Open the precedent in " & Extension.EncloseInQuotes("Normal Mode") & " to send the fax", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 57                                     ' = "This function is only available to an email Document Type"
                MsgBox("This function is only available to an email Document Type", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
            Case 58
                MsgBox("This name is reserved by Windows.", MsgBoxStyle.Critical + MsgBoxStyle.MsgBoxSetForeground, My.AutomationSettings.ApplicationName)
        End Select


    End Sub
    Friend Function CombinePath(sPathA As String, sPathB As String) As String
        Return FileIO.FileSystem.CombinePath(sPathA, sPathB.Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Function

    ''' <summary>
    ''' oCardListXML is ByRef and is assigned the service result even when the function then returns
    ''' Failure. Success needs a non-empty card list and a matter XML that loads. On any exception
    ''' an error dialog is shown and Failure is returned.
    ''' </summary>
    Friend Function ConstructCardList(sMatterCode As String, ByRef oCardListXML As XElement) As LEAPFunctionResult

        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim oMatterXML As XElement = Nothing
        Dim cardService As ICardService = ServiceLocator.Resolve(Of ICardService)()
        Try

            ' RunSync blocks the calling thread until the card service task completes.
            oCardListXML = AsyncUtil.RunSync(Function() cardService.CreateCardListFromMatterCards(sMatterCode))
            If oCardListXML IsNot Nothing AndAlso oCardListXML.HasElements Then

                'Get the matter XML
                If LoadXMLFile(oMatterXML, My.FilePaths.FilePaths.MatterXML(sMatterCode.ToGUID).FullName, False, 5, True) = LEAPFunctionResult.Success Then
                    'check substitution
                    If Not String.IsNullOrEmpty(oMatterXML.<Substitution>.<Client>.Value) Then
                        ' The four passes run in this order on the same list, so any clone or
                        ' retargeted record from an earlier pass is visible to later ones. If a
                        ' substituted value equals a later base id ("7", "4" or "193"), that
                        ' record is duplicated again by the later pass.
                        If oMatterXML.<Substitution>.<Client>.Value <> "0" Then PerformCreateSubstitutes(oCardListXML, "3", oMatterXML.<Substitution>.<Client>.Value)
                    End If
                    If Not String.IsNullOrEmpty(oMatterXML.<Substitution>.<OtherSide>.Value) Then
                        If oMatterXML.<Substitution>.<OtherSide>.Value <> "0" Then PerformCreateSubstitutes(oCardListXML, "7", oMatterXML.<Substitution>.<OtherSide>.Value)
                    End If
                    If Not String.IsNullOrEmpty(oMatterXML.<Substitution>.<OtherSideSolicitor>.Value) Then
                        If oMatterXML.<Substitution>.<OtherSideSolicitor>.Value <> "0" Then PerformCreateSubstitutes(oCardListXML, "4", oMatterXML.<Substitution>.<OtherSideSolicitor>.Value)
                    End If
                    'Allow multiple Opposing Insurer in WordBill library
                    If Not String.IsNullOrEmpty(oMatterXML.<Substitution>.<OtherSideInsurer>.Value) Then
                        If oMatterXML.<Substitution>.<OtherSideInsurer>.Value <> "0" Then PerformCreateSubstitutes(oCardListXML, "193", oMatterXML.<Substitution>.<OtherSideInsurer>.Value)
                    End If

                    ' Success is set even when no substitution applied, as long as the matter XML
                    ' loaded.
                    iResult = LEAPFunctionResult.Success
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
        oMatterXML = Nothing
        Return iResult
    End Function

    ''' <summary>
    ''' This rewrites matching records in place and keeps no copy of the base party, unlike
    ''' PerformCreateSubstitutes.
    ''' </summary>
    Private Sub PerformSubsitution(ByRef oCardList As XElement, sBaseValue As String, sSubstitutedValue As String)
        For Each oRecord In oCardList.Elements.Where(Function(lRecord) lRecord.<Table_TableId>.Value = sBaseValue)
            oRecord.<Table_TableId>.Value = sSubstitutedValue
        Next
    End Sub

    ''' <summary>
    ''' Records are matched on Table_TableId as text, so the base value must match the element's
    ''' text exactly.
    ''' </summary>
    Private Sub PerformCreateSubstitutes(ByRef oCardList As XElement, sBaseValue As String, sSubstitutedValue As String)

        'This function will duplicate the base party and add further travesal of the substituted card/file
        For Each oRecord In (From lRecord In oCardList.Elements Where lRecord.<Table_TableId>.Value = sBaseValue).ToList
            ' The clone keeps the base party's id and goes to the end of the list. The original
            ' stays where it is and takes the substituted id. For example, with [A:3] and a Client
            ' substitution of 12, the list becomes [A:12, A':3]. If nothing matches, the list is
            ' unchanged.
            oCardList.Add(New XElement(oRecord))
            oRecord.<Table_TableId>.Value = sSubstitutedValue
        Next

    End Sub

    ''' <summary>
    ''' bDidWeStartWord is only ever set to True here, never to False. Callers must set it before
    ''' the call and read it afterwards to know whether a new Word process was created.
    ''' </summary>
    Public Function CaptureWordSession(ByRef bDidWeStartWord As Boolean, Optional ByVal bShowMessage As Boolean = True) As LEAPFunctionResult

        Dim oWordApplication As Object = Nothing
        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        Dim sDebugText As String = String.Empty
        Try
            'Check to see if we already have a word session
            If Not IsNothing(WordApplication) Then
                'We already have an existing session, but is it still open, check against the version
                Try
                    ' Reading Version is only a liveness probe. A COM reference to a Word instance
                    ' that has gone away throws here, and that is the signal to drop it and
                    ' reconnect.
                    Dim sVersion As String = WordApplication.Version
                    sDebugText = "We already have an instance of Word"
                    iResult = LEAPFunctionResult.Success
                Catch ex As Exception
                    'Word has lost its' connection
                    _logger.Debug(ex, "Word Version Exception:" & vbCrLf & ex.ToString)
                    WordApplication = Nothing
                End Try

                ' Exit Try skips the reconnect when the held instance still answers. Control goes
                ' straight to the logging after the Try block.
                If iResult = LEAPFunctionResult.Success Then Exit Try
            End If

            'We will need to show a window to the user to tell them that word is opening (This must happen before they can proceed)
            If bShowMessage Then StatusFormShow("Connecting to Word...")

            'Try to CaptureWordApplication
            CaptureExistingWordApplication(oWordApplication, sDebugText)

            'If this fails then we need to create a new word session
            If IsNothing(oWordApplication) Then
                Try
                    ' Reached only when no running instance was found. This starts a new Word
                    ' process.
                    oWordApplication = CreateObject("Word.Application", "")
                    sDebugText = "Created new Word Session"
                    bDidWeStartWord = True
                Catch ex As Exception
                    ' Word has broken totally
                    _logger.Debug(ex, Nothing)
                End Try
            End If

            'Set the returned Application Object to Global Variable
            WordApplication = oWordApplication
            ' Success is set once the capture steps have produced a Word session.
            If Not IsNothing(oWordApplication) Then iResult = LEAPFunctionResult.Success

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        'Log the Event (Create and Capture Word)
        _logger.Debug("CaptureWordSession: " & iResult.ToString & " (" & sDebugText & ")")
        Return iResult

    End Function

    ''' <summary>
    ''' GetObject with no path attaches to a Word instance that is already running. When none is
    ''' running it throws, the error is logged at debug level, and oWordApp is left as it was.
    ''' </summary>
    Public Sub CaptureExistingWordApplication(ByRef oWordApp As Object, Optional ByRef sDebugText As String = Nothing)

        'We need to create the initial Word Session
        Try
            'Get the word session
            oWordApp = GetObject(, "Word.Application")
            ' sDebugText is set only when the attach succeeds, so a failed attempt keeps the
            ' caller's text.
            sDebugText = "Using existing instance of Word"
        Catch ex As Exception
            _logger.Debug(ex, Nothing)
        End Try

    End Sub
    Friend Sub CleanUpWordSession()
        'This routine cleans up our 'reference' to the Word session (Which may or not be our own startup)
        Try
            _logger.Debug("Cleaning up Word Session")

            ' The With expression is evaluated before the Nothing test below. No member is reached
            ' until after that test, so a missing session just leaves the routine.
            With WordApplication
                If IsNothing(WordApplication) Then Exit Sub
                'This should close all the documents currently open
                For Each oDocument In WordApplication.Documents
                    _logger.Debug($"Closing Opened Document: {oDocument.FullName}")
                    ' 0 closes without saving, so unsaved edits in every open document are
                    ' discarded. This covers all of Word's documents, not only ones this add-in
                    ' opened.
                    oDocument.Close(0)
                Next

                '...Quit Word
                .Quit(SaveChanges:=0)
                WordApplication = Nothing
            End With

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    Public Function FixMergeFile(sMergeFilePath As String) As LEAPFunctionResult

        Dim iResult As LEAPFunctionResult = LEAPFunctionResult.Failure
        ' Elapsed time is logged on both success and failure. The stopwatch is started first so it
        ' exists in both the catch block and the log line.
        Dim sTempText As String

        Dim sw As System.Diagnostics.Stopwatch = Nothing

        Try
            sw = System.Diagnostics.Stopwatch.StartNew
            'Read the merge file into a string
            sTempText = Join(ReadAllLines(sMergeFilePath, False), vbCr) 'Re-assemble the text
            ' Lines are joined with CR alone, then every CR becomes CRLF, so each separator comes
            ' out as CRLF. For example, lines "a" and "b" become "a" CR "b", then "a" CR LF "b".
            ' Join adds nothing after the last line, and any CR left inside a line is also turned
            ' into CRLF.
            sTempText = WordStringManipulation.Replace97(sTempText, vbCr, vbCrLf, 1, -1, CompareMethod.Binary) '...replace all CRs with CRLFs

            'Write the file
            WriteTextFile(sMergeFilePath, sTempText, False)
            iResult = LEAPFunctionResult.Success

        Catch ex As Exception
            ' Stopping here is repeated below, and stopping an already stopped stopwatch has no
            ' effect.
            sw.Stop()
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        If sw.IsRunning Then
            sw.Stop()
        End If
        _logger.Debug($"FixMergeFile: {iResult} ({sw.Elapsed})")
        sw = Nothing
        Return iResult

    End Function

    ''' <summary>
    ''' The result compares oDateToCompareTo against oExpiryDate. Earlier means it falls before the
    ''' expiry date, and Later means after it.
    ''' </summary>
    Public Function DateHasExpired(oDateToCompareTo As Date, oExpiryDate As Date) As DateCompare

        'This function decides if a date comparer has expired with respect to an expery date

        Dim iResult As DateCompare
        Try

            'convert dates to local time
            Dim oCompareDate As DateTime = oDateToCompareTo.ToLocalTime()
            Dim oExpiryingDate As DateTime = oExpiryDate.ToLocalTime()
            'Check if the dates are equal
            Select Case DateTime.Compare(oCompareDate, oExpiryingDate)
                Case Is < 0
                    iResult = DateCompare.DateIsEarlierThanComparer
                Case 0
                    iResult = DateCompare.DateIsComperer
                Case Else
                    iResult = DateCompare.DateIsLaterThanComparer
            End Select


        Catch ex As Exception
            ' On an exception, iResult keeps the enum's default zero value, which is returned
            ' without any message to the user.
            _logger.Error(ex, Nothing)
        End Try

        Return iResult

    End Function

End Module
