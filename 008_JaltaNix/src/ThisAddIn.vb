' Runs the Word add-in's lifecycle. Startup hands initialisation to a separate thread, which waits
' briefly for the ribbon, fills shared Word state, localises ribbon text and wires action and
' session events; the shared active flag is set only after AddinAccessable.Initialise succeeds,
' and the print, close, open, quit and ribbon code check it before acting. Document open, new,
' save, print and close events keep a list of document wrappers, idle detection and per-document
' custom task panes in step. The insert-field, insert-clause, legacy insert and wordbill panes are
' created on demand and keyed by a GUID read from each document, and closing them saves their
' width to settings. Auto-time state arrives through event aggregator events and is written into
' the active document's stopwatch, while ShowHideAutomationControls recomputes ribbon visibility
' after actions, document switches and toolbar recovery.
Imports System.Resources
Imports System.Reflection
Imports System.Security
Imports System.Security.Policy
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Microsoft.Office.Tools
Imports BrilaTro
Imports BrilaTro.Images
Imports BrilaTro.Public.DirectoryPaths
Imports BrilaTro.Public.PublicInformation
Imports BrilaTro.WordCustomPart
Imports BrilaTro.TimeTracking
Imports BrilaTro.Modules.Misc
Imports BrilaTro.OfficeApplications.Word
Imports BrilaTro.Tools
Imports ElriZa.Robin.Facade
Imports ElriZa.Robin.InsertFieldsPane
Imports ElriZa.Robin.AutoTimeActivityProperties
Imports ElriZa.Robin.Common.CustomMessageBox
Imports ElriZa.Services
Imports ElriZa.Services.DI
Imports ElriZa.Services.Utils
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Contracts.Models
Imports Word = BrilaTro.OfficeApplications.Word.Word


Public NotInheritable Class ThisAddIn

#Region "Properites"

    ''' <summary>
    ''' Element name passed to LEAPWordCustomPartTools to read a document's GUID. That GUID is the
    ''' key used with mWord2013Miscellaneous to find the task panes that belong to that document,
    ''' both when showing panes and when closing them.
    ''' </summary>
    Private Const LEAP_GUID As String = "LEAP_GUID"
    ''' <summary>
    ''' Upper-cased action names, rebuilt by UpdateControlsBeforeAction and set back to Nothing by
    ''' FinaliseUpdateControls. UpdateControlsAfterAction repaints the ribbon only when the finished
    ''' action's name is in this list, so an after-action event that had no before-action event
    ''' repaints nothing.
    ''' </summary>
    Private m_oUpdateControlsTrigger As New List(Of String)
    ''' <summary>
    ''' Becomes True only in ThisAddinDelayedStartup, after AddinAccessable.Initialise succeeds.
    ''' Until then the print, close, open and quit handlers, the wordbill pane and the ribbon
    ''' methods return early or hide the add-in's controls. Word events can arrive while the startup
    ''' thread is still running.
    ''' </summary>
    Private Shared m_bAddinActive As Boolean = False
    ''' <summary>
    ''' Held as the typed interop object for early-bound calls. The WordApplication property hands
    ''' out the same reference as Object. Assigned in ThisAddinDelayedStartup and cleared in
    ''' ThisAddIn_Shutdown.
    ''' </summary>
    Private Shared m_oWordApplication As Microsoft.Office.Interop.Word.Application = Nothing
    ''' <summary>
    ''' Cached wordbill pane. ShowLanmeVoInsertForm creates it once and reuses it.
    ''' DocumentBeforeClose hides, removes and disposes it and sets it back to Nothing, so the next
    ''' request builds a fresh pane with current data.
    ''' </summary>
    Private Shared WithEvents m_octpWordbillInsertTable As CustomTaskPane = Nothing
    ''' <summary>
    ''' Invoice insert-field pane reference. DocumentBeforeClose hides it and drops the reference,
    ''' but it stays in LeapCustomTaskPanes.
    ''' </summary>
    Private Shared WithEvents m_octpInvoiceInsertField As CustomTaskPane = Nothing
    Private Shared WithEvents m_bwStartup As BackgroundWorker = Nothing
    ''' <summary>
    ''' Session id taken from the Word window caption when this instance was started for a mailing.
    ''' When it is non-empty, ThisAddinDelayedStartup sends the finished-loading notification with
    ''' it, whether initialisation succeeded or not.
    ''' </summary>
    Private m_WordMailingsSessionId As String

    Private Shared _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("ThisAddIn")
    Private Shared m_oRibbon As RenmeNiaRibbon
    Private Shared _ribbon As RenmeNiaRibbon

    Private Shared activeFragments = New List(Of ActiveTimeFragment)
    ''' <summary>
    ''' Shared running flag, set from TimerStateChangedEvent payloads. UpdateStopwatchElapsed reads
    ''' it to decide whether a rewritten stopwatch is restarted or left stopped, whichever document
    ''' the stopwatch belongs to.
    ''' </summary>
    Public Shared TimerIsRunning As Boolean
    ''' <summary>
    ''' Starts True. The Boolean HandleTimerStateChangedEvent overload sets it from the auto-time
    ''' pane's validation result. While it is False, DocumentBeforeClose shows an error box and
    ''' cancels every close, because the flag is shared across all documents rather than kept per
    ''' document.
    ''' </summary>
    Private Shared isTimerValid As Boolean = True

    Public Shared Sub RegisterRibbon(ribbon As RenmeNiaRibbon)
        ' This sets _ribbon, which the timer and auto-time handlers use. The rest of the class
        ' reads m_oRibbon through BrilaTroRibbon.
        _ribbon = ribbon
    End Sub

    ' Return whether the add-in is running or not.
    Public Shared ReadOnly Property AddinActive() As Boolean
        Get
            Return m_bAddinActive
        End Get
    End Property

    Public Shared ReadOnly Property LEAPCustomTaskPanes() As CustomTaskPaneCollection
        Get
            ' Returns whatever ThisAddinDelayedStartup stored from Me.CustomTaskPanes. It is
            ' Nothing before that step runs and again after ThisAddIn_Shutdown disposes the
            ' collection.
            Return Word.LeapCustomTaskPanes
        End Get
    End Property

    Public Shared Property BrilaTroRibbon() As RenmeNiaRibbon
        Get
            ' Read by WaitForRibbon's polling loop on the startup thread; the setter below is how
            ' a ribbon instance becomes visible to it.
            Return m_oRibbon
        End Get
        Set(ByVal value As RenmeNiaRibbon)
            ' Set by code outside this class. Until this runs, SetLocalisationResources,
            ' ShowHideAutomationControls and the recovery methods have no ribbon to work on.
            m_oRibbon = value
        End Set
    End Property

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1303:Do not pass literals as localized parameters", MessageId:="System.Windows.Forms.MessageBox.Show(System.String)")>
    Public Shared ReadOnly Property WordApplication() As Object
        Get
            ' Exposed as Object, so callers such as the save-wait loops, DocumentBeforeClose and
            ' ActiveDocumentIsWindowless reach Documents, ActiveDocument and
            ' BackgroundSavingStatus through late binding.
            Return m_oWordApplication
        End Get
    End Property

#End Region


#Region "Delayed Startup"
    Private Sub ThisAddinDelayedStartup()

        ' Stays at -1 unless the success branch is reached, where it becomes 0. The final log line
        ' therefore shows whether initialisation completed, including when an exception escaped
        ' part-way.
        Dim oChangeProjectPropertiesResult As LEAPFunctionResult = -1

        Try

            _logger.Debug("ThisAddinDelayedStartup called")
            ' The ribbon setter and this thread are not ordered. If the ribbon has not been handed
            ' over yet, wait up to five seconds for it.
            If m_oRibbon Is Nothing Then
                WaitForRibbon()
            Else
                _logger.Debug("ThisAddinDelayedStartup succesfully captured ribbon, no wait required")
            End If

            ' Runs before the ribbon check, so the isolated-storage evidence is adjusted even in
            ' instances that then skip initialisation.
            VerifySecurityEvidenceForIsolatedStorage(Me.GetType().Assembly)

            ' Without a ribbon there is nothing to show, so initialisation stops here, unless the
            ' instance was started for a mailing, which carries on without one. Exit Try skips the
            ' rest of the block, but the mailing notification and the final log below still run.
            If m_oRibbon Is Nothing AndAlso Not BrilaTro.Mailings.Mailings.ApplicationInstanceInitialisedByMailings() Then
                _logger.Debug("The Ribbon Is Nothing, so we aren't going to initialise.")
                Exit Try
            End If

            DependencyInjection.Bootstrap()
            PublicDirectoryPaths.RefreshLeapServicePathReferences()

            'set the application object handle
            m_oWordApplication = Application

            ' A mailing instance is recognised by its caption prefix. For example, a caption of
            ' Word_Mailings_ABC leaves ABC as the session id once the prefix is removed.
            If m_oWordApplication.Caption.StartsWith("Word_Mailings_") Then
                'If this word instance is part of a Mailing Task then extract the SessionGUID
                m_WordMailingsSessionId = m_oWordApplication.Caption.Replace("Word_Mailings_", "")
                _logger.Debug(String.Format("Word Mailings SessionId:{0} ", m_WordMailingsSessionId))
            End If

            'Pass the Custom Task Panes down for other objects to use
            Word.LeapCustomTaskPanes = Me.CustomTaskPanes

            'Pass the resource manager down
            BrilaTro.OfficeApplications.Word.Word.WordResourceManager = My.Resources.ResourceManager

            'Pass the application down
            Word.WordApplication = m_oWordApplication

            ' Labels are written after the shared Word fields are assigned and before
            ' AddinAccessable.Initialise, so the ribbon has localised text even when
            ' initialisation then fails.
            SetLocalisationResources()
            Word.CallAutoExecRoutine()

            ' Event wiring, the active flag, the ribbon enable and the startup worker all depend
            ' on this result. On failure, only an error log entry and a status bar message are
            ' produced, and the add-in stays inactive.
            If AddinAccessable.Initialise(HostApplicationTypes.MicrosoftWord) = LEAPFunctionResult.Success Then

                AddHandler Word.LEAPGuidDocumentVariableDeleted, AddressOf DocumentVariableDeleted
                AddHandler Word.RefreshLEAPToolbarBeforeWordAction, AddressOf UpdateControlsBeforeAction
                AddHandler Word.RefreshLEAPToolbarAfterWordAction, AddressOf UpdateControlsAfterAction
                AddHandler Word.RefreshInsertFieldsPaneAfterUpdate, AddressOf UpdateInsertFieldsPaneAfterUpdate

                ' SessionSwitch is a static event, so this subscription keeps the add-in instance
                ' reachable until ThisAddIn_Shutdown removes it.
                AddHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch

                ' Set before ShowHideControls, because ShowHideAutomationControls hides every
                ' add-in tab and group while this flag is False.
                m_bAddinActive = True

                If Not IsNothing(BrilaTroRibbon()) Then
                    BrilaTroRibbon.EnableDisableControls(True)
                End If

                ShowHideControls()

                m_bwStartup = New BackgroundWorker()

                m_bwStartup.RunWorkerAsync()

                'OK
                oChangeProjectPropertiesResult = 0

                BrilaTro.Modules.Auth.LeapAuth.GetAuthToken()

            Else
                _logger.Error(My.Resources.InitialiseFailure)
                Me.Application.StatusBar = "Contoso Docs: Failed to initialise. Please check the event log."

            End If

        Catch ex As Exception
            ' An exception thrown before the success branch leaves m_bAddinActive False, so the
            ' Word handlers keep skipping their add-in work for the rest of the session.
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

        ' Placed after the Try, so a mailing session gets the notification whether initialisation
        ' succeeded, failed or threw.
        If Not String.IsNullOrEmpty(m_WordMailingsSessionId) Then
            _logger.Debug(String.Format("Writing FinishedLoadingNotification file for Mailings. SessionId:{0} ", m_WordMailingsSessionId))
            AddinStatusService.SendFinishedLoadingNotification(m_WordMailingsSessionId, "WORD")
        End If

        _logger.Debug(String.Format("ThisAddinDelayedStartup: {0}", oChangeProjectPropertiesResult.ToString))

    End Sub
#End Region

#Region "Localisation"

    Private Shared Function GetResourceManager() As ResourceManager
        Return My.Resources.ResourceManager
    End Function

    ''' <summary>
    ''' Bundles the resource manager with two sets: the one for Word's current culture and the
    ''' default set. Each GetResourceString call in this class receives both together.
    ''' </summary>
    Public Shared Function GetResources() As (resourceManager As ResourceManager, cultureResources As ResourceSet, defaultResources As ResourceSet)
        Dim app = BrilaTro.Modules.Misc.LanguageUtils.GetCurrentCultureInfo(HostApplicationTypes.MicrosoftWord)
        Dim manager = GetResourceManager()
        Dim cultureResources = BrilaTro.Modules.Misc.LanguageUtils.GetResourceSet(manager, app)
        Dim defaultResources = BrilaTro.Modules.Misc.LanguageUtils.GetDefaultResourceSet(manager)
        Return (manager, cultureResources, defaultResources)
    End Function

    ''' <summary>
    ''' Writes localised text to the ribbon labels and SuperTips listed below. Keys are the control
    ''' name followed by _Label or _Tooltip, and each lookup gets both the culture set and the
    ''' default set. All assignments share one Try, so the first failing lookup or member stops the
    ''' rest; the exception is logged and shown. If m_oRibbon is Nothing, as on the mailing path,
    ''' the first member access throws into the same Catch.
    ''' </summary>
    Private Sub SetLocalisationResources()

        Dim resources = GetResources()
        Dim cultureResourceSet As ResourceSet = resources.cultureResources
        Dim defaultResourceSet As ResourceSet = resources.defaultResources

        Try

            'Main tab
            With m_oRibbon
                .RenmeNia_grpDocumentControl.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpDocumentControl_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSaveClose.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveClose_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnRenameSaveClose.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnRenameSaveClose_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSaveTimeRecording.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveTimeRecording_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSave.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSave_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnCancel.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnCancel_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnUpdate.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnUpdate_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnDelete.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnDelete_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnShareDocument.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnShareDocument_Label", cultureResourceSet, defaultResourceSet)
                .TabRenmeNia_grpRenmeNiaActivity.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpRenmeNiaActivity_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaActivity_btnIsBillable.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaActivity_btnIsBillable_Label", cultureResourceSet, defaultResourceSet)
                .TabRenmeNia_grpTeams.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpTeams_Label", cultureResourceSet, defaultResourceSet)
                .btnTeamsSendDocument.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnTeamsSendDocument_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpAdvancedFunctions.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpAdvancedFunctions_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnBringToFront.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnBringToFront_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnApplyContainer.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnApplyContainer_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnRunFillins.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnRunFillins_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnConvertFieldsToText.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnConvertFieldsToText_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEncText.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEncText_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnMultiplePrint.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnMultiplePrint_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_mnuSaveAs.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_mnuSaveAs_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveACopy.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveACopy_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveToMatter.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveToMatter_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveAs.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveAs_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnLeapSpellChecker_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveNormal.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveNormal_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSpecialPaste.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSpecialPaste_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSavePDFToMatter_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_mnuEmail.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_mnuEmail_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsAttachment.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsAttachment_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsPDF.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsPDF_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsContent.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsContent_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsBody.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsBody_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsLink.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsLink_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnRename.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnRename_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnCc.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnCc_Label", cultureResourceSet, defaultResourceSet)
                .btnShowFieldProperties.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowFieldProperties_Label", cultureResourceSet, defaultResourceSet)
                .btnFormatFields.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnFormatFields_Label", cultureResourceSet, defaultResourceSet)
                .btnInsertClause.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnInsertClause_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpEditing.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpEditing_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaEditing_mnuEditing.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaEditing_mnuEditing_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnInsertNewFields.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnInsertNewFields_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnInsert.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnInsert_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnFormatFields.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnFormatFields_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnReplaceReferences.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnReplaceReferences_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnToggleFields.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnToggleFields_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnShadeContentControls.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnShadeContentControls_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnCheckFields.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnCheckFields_Label", cultureResourceSet, defaultResourceSet)
                .btnShowTableFieldProperties.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowTableFieldProperties_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaEditing_btnChangeMatterData.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaEditing_btnChangeMatterData_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnFirstRecord.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnFirstRecord_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnPreviousRecord.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnPreviousRecord_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnNextRecord.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnNextRecord_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnLastRecord.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnLastRecord_Label", cultureResourceSet, defaultResourceSet)
                .TabRenmeNia_grpRenmeNiaExpressWordbill.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpRenmeNiaExpressWordbill_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnLaunchTableEditor.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnLaunchTableEditor_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnInsert.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnInsert_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnInsertRapidPayFooter_Label", cultureResourceSet, defaultResourceSet)
                .TabRenmeNia_grpRenmeNiaInvoice.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpRenmeNiaInvoice_Label", cultureResourceSet, defaultResourceSet)
                .btnShowInvoiceInsertFieldPane.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowInvoiceInsertFieldPane_Label", cultureResourceSet, defaultResourceSet)
                .TabRenmeNia_grpFeedback.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabRenmeNia_grpFeedback_Label", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnFeedback.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnFeedback_Label", cultureResourceSet, defaultResourceSet)

                'Tab Home
                .TabHome_grpTalveRexumentControl.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpTalveRexumentControl_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveClose.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveClose_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnRenameSaveClose.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnRenameSaveClose_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveTimeRecording.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveTimeRecording_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSave.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSave_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnCancel.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnCancel_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnUpdate.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnUpdate_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnRename.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnRename_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnDelete.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDelete_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnBringToFront.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnBringToFront_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnBillable.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnBillable_Label", cultureResourceSet, defaultResourceSet)
                .TabHome_grpRenmeNia.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpRenmeNia_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeRenmeNia_btnSaveToLEAP.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeRenmeNia_btnSaveToLEAP_Label", cultureResourceSet, defaultResourceSet)

                'Tab Recover Toolbar
                .TabHome_grpRecoverToolbar.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHome_grpRecoverToolbar_Label", cultureResourceSet, defaultResourceSet)
                .TabHomeRecoverToolbar_btnRecoverToolbar.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeRecoverToolbar_btnRecoverToolbar_Label", cultureResourceSet, defaultResourceSet)


                'Tab Insert
                .TabInsert_grpRenmeNia.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabInsert_grpRenmeNia_Label", cultureResourceSet, defaultResourceSet)
                .TabInsertRenmeNia_btnInsert.Label = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabInsertRenmeNia_btnInsert_Label", cultureResourceSet, defaultResourceSet)

                'Tooltips
                .RenmeNiaDocumentControl_btnSaveClose.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnRenameSaveClose.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnRenameSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSaveTimeRecording.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveTimeRecording_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSave.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSave_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnCancel.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnCancel_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnUpdate.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnUpdate_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnDelete.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnDelete_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnShareDocument.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnShareDocument_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnTeamsSendDocument.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnTeamsSendDocument_Tooltip", cultureResourceSet, defaultResourceSet)
                ' Only the two bring-to-front tooltips go through the {ApplicationName}
                ' replacement, using the imported ApplicationName value. Every other string is
                ' used exactly as returned.
                .RenmeNiaAdvancedFunctions_btnBringToFront.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnBringToFront_Tooltip", cultureResourceSet, defaultResourceSet).Replace("{ApplicationName}", ApplicationName.ToString)
                .RenmeNiaAdvancedFunctions_btnApplyContainer.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnApplyContainer_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnRunFillins.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnRunFillins_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnConvertFieldsToText.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnConvertFieldsToText_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEncText.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEncText_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnMultiplePrint.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnMultiplePrint_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveACopy.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveACopy_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveToMatter.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveToMatter_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveAs.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveAs_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnLeapSpellChecker.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnLeapSpellChecker_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSaveNormal.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSaveNormal_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnSpecialPaste.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnSpecialPaste_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsAttachment.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsAttachment_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsPDF.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsPDF_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsContent.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsContent_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsBody.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsBody_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnEmailAsLink.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnEmailAsLink_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnRename.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnRename_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnCc.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnCc_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnShowFieldProperties.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowFieldProperties_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnFormatFields.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnFormatFields_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnInsertClause.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnInsertClause_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaEditing_mnuEditing.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaEditing_mnuEditing_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnInsertNewFields.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnInsertNewFields_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnInsert.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnInsert_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnFormatFields.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnFormatFields_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnReplaceReferences.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnReplaceReferences_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnToggleFields.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnToggleFields_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnShadeContentControls.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnShadeContentControls_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnCheckFields.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnCheckFields_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnShowTableFieldProperties.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowTableFieldProperties_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaEditing_btnChangeMatterData.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaEditing_btnChangeMatterData_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnFirstRecord.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnFirstRecord_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnPreviousRecord.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnPreviousRecord_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnNextRecord.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnNextRecord_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNia_grpMailingControl_btnLastRecord.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNia_grpMailingControl_btnLastRecord_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnLaunchTableEditor.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnLaunchTableEditor_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnInsert.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnInsert_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaExpressWordbill_btnInsertRapidPayFooter.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaExpressWordbill_btnInsertRapidPayFooter_Tooltip", cultureResourceSet, defaultResourceSet)
                .btnShowInvoiceInsertFieldPane.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("btnShowInvoiceInsertFieldPane_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaAdvancedFunctions_btnFeedback.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("RenmeNiaAdvancedFunctions_btnFeedback_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveClose.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnRenameSaveClose.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnRenameSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveTimeRecording.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveTimeRecording_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSave.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSave_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnCancel.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnCancel_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnUpdate.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnUpdate_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnRename.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnRename_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnDelete.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDelete_Tooltip", cultureResourceSet, defaultResourceSet)
                ' Same placeholder replacement as the add-in tab's bring-to-front tooltip.
                .TabHomeTalveRexumentControl_btnBringToFront.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnBringToFront_Tooltip", cultureResourceSet, defaultResourceSet).Replace("{ApplicationName}", ApplicationName.ToString)
                .TabHomeRenmeNia_btnSaveToLEAP.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeRenmeNia_btnSaveToLEAP_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeRecoverToolbar_btnRecoverToolbar.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabHomeRecoverToolbar_btnRecoverToolbar_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabInsertRenmeNia_btnInsert.SuperTip = BrilaTro.Modules.Misc.LanguageUtils.GetResourceString("TabInsertRenmeNia_btnInsert_Tooltip", cultureResourceSet, defaultResourceSet)
            End With

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

    End Sub

#End Region

#Region "Handlers"

    ''' <summary>
    ''' Tracks the workstation lock in the shared IsComputerLocked flag.
    ''' ManualActivateOnComputerUnlock is a one-shot request: it is cleared before
    ''' ManuallyActivateApplication runs, so later unlocks do nothing until something sets it again.
    ''' All other switch reasons are ignored.
    ''' </summary>
    Sub SystemEvents_SessionSwitch(ByVal sender As Object, e As SessionSwitchEventArgs)
        If e.Reason = SessionSwitchReason.SessionLock Then
            IsComputerLocked = True
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer LOCKED")
        ElseIf e.Reason = SessionSwitchReason.SessionUnlock Then
            IsComputerLocked = False
            _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Computer UNLOCKED")
            If ManualActivateOnComputerUnlock = True Then
                ManualActivateOnComputerUnlock = False
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] Manually activating Word Application on computer unlocked")
                ManuallyActivateApplication()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Brings the Word process to the front, then looks in g_oDocuments for the wrapper equal to
    ''' the active document and calls its ManualDocumentActivate. A document that was never wrapped
    ''' is skipped without notice. Errors are only logged, with no dialog.
    ''' </summary>
    Private Sub ManuallyActivateApplication()
        Try
            Toolbox.BringToFrontCurrentProcess()

            Dim doc As Word2013Document = mWord2013Miscellaneous.g_oDocuments.Find(Function(d) d.Equals(BrilaTro.OfficeApplications.Word.Word.ActiveDocument))

            If doc IsNot Nothing Then
                doc.ManualDocumentActivate()
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Idle callback registered in StartIdleDetection. For a TalveRexument it stops TimeEntry,
    ''' which keeps its total, and closes the current active-time span. For example, an
    ''' ActiveTimeStopwatch at 00:04:30 becomes a fragment stamped now with 00:04:30, and the
    ''' stopwatch returns to zero. Other documents are handed to NonTalveRexumentService by window
    ''' name.
    ''' </summary>
    Private Sub OnIdleTime()
        _logger.Debug("[AUTOTIME] [Idle Detection] OnIdleTime")

        'If the current document is a TalveRexument then we need to pause the timer immediately
        If IdleDetectionServiceManager.Instance.IsTalveRexument Then
            Dim talveRex As TalveRexument = DirectCast(IdleDetectionServiceManager.Instance.Document, TalveRexument)

            If talveRex.TimeEntry.IsRunning Then
                talveRex.TimeEntry.Stop()
                talveRex.IsTimerRunning = False
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] Time recording STOPPED: {talveRex.TimeEntry.Elapsed}, Document:{talveRex.Name}")
            End If

            ' Reset also stops the stopwatch. A repeated idle callback therefore finds both timers
            ' stopped and adds no zero-length fragment.
            If talveRex.ActiveTimeStopwatch.IsRunning Then
                talveRex.ActiveTimeFragments.Add(New ActiveTimeFragment(DateTime.Now, talveRex.ActiveTimeStopwatch.Elapsed))
                talveRex.ActiveTimeStopwatch.Reset()
                _logger.Debug($"{DateTime.Now:hh:mm:ss:ff} [AUTOTIME] [Idle Detection] ActiveTime recording Reset, Document:{talveRex.Name}")
            End If
        Else
            NonTalveRexumentService.Instance.StopTimeTracking(IdleDetectionServiceManager.Instance.ActiveDocumentWindowName)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of OnIdleTime. It restarts TimeEntry, which continues from its stopped total,
    ''' and starts a new active-time span from zero. Both steps are guarded, so a timer that is
    ''' already running is left alone. This path does not set IsTimerRunning.
    ''' </summary>
    Private Sub OnActivityResumption()
        _logger.Debug("[AUTOTIME] [Idle Detection] OnActivityResumption")

        'If the current document is a TalveRexument then we need to restart the timer immediately
        If IdleDetectionServiceManager.Instance.IsTalveRexument Then
            Dim talveRex As TalveRexument = DirectCast(IdleDetectionServiceManager.Instance.Document, TalveRexument)
            If Not talveRex.TimeEntry.IsRunning Then
                talveRex.TimeEntry.Start()
                _logger.Debug($"[AUTOTIME] [Idle Detection] Time recording RESUMED. Document:{talveRex.Name}")
            End If

            If Not talveRex.ActiveTimeStopwatch.IsRunning Then
                talveRex.ActiveTimeStopwatch.Start()
                _logger.Debug($"[AUTOTIME] [Idle Detection] ActiveTime recording RESUMED. Document:{talveRex.Name}")
            End If
        Else
            NonTalveRexumentService.Instance.StartTimeTracking(IdleDetectionServiceManager.Instance.ActiveDocumentWindowName)
        End If
    End Sub

    ''' <summary>
    ''' Probes the user isolated store for the domain. If that fails, it adds host evidence for the
    ''' assembly's file location and for the MyComputer zone, then writes the combined evidence into
    ''' the AppDomain's private _SecurityIdentity field by reflection. Both pieces of evidence are
    ''' added. When the probe succeeds, nothing changes. GetField returns Nothing if the field name
    ''' does not exist, and SetValue then throws to the caller.
    ''' </summary>
    Public Sub VerifySecurityEvidenceForIsolatedStorage(ByVal assembly As System.Reflection.Assembly)

        Dim useIsolatedStorage As Boolean = True
        Dim evidence As Evidence

        evidence = Thread.GetDomain().Evidence

        Try
            ' The store is opened only as a probe and closed at once by Using. Only an
            ' IsolatedStorageException counts as failure; any other exception propagates to
            ' ThisAddinDelayedStartup's Catch.
            Using System.IO.IsolatedStorage.IsolatedStorageFile.GetUserStoreForDomain()
            End Using

        Catch ex As Global.System.IO.IsolatedStorage.IsolatedStorageException
            _logger.Error(ex)
            useIsolatedStorage = False
        End Try

        If Not useIsolatedStorage Then
            ' 1. Get the Url from where the assembly/add-in is located.
            CObj(evidence).AddHostEvidence(New Url(assembly.Location))

            ' OR

            ' 2. Get the Zone type of the assembly/add-in.
            ' For example: LocalIntranet, Internet, Trusted, Untrusted, or MyComputer, where
            '              MyComputer is solely composed of the add-ins that are installed in the machine.
            CObj(evidence).AddHostEvidence(New Zone(SecurityZone.MyComputer))

            ' Change the evidence of the add-in to include the Url (Zone type) as obtained from (1) 
            ' or (2) above.
            Dim thisDomain As AppDomain = Thread.GetDomain
            Dim objType As System.Type = thisDomain.GetType
            Dim setAssemblyEvidence As System.Reflection.FieldInfo
            'Get the private field SecurityIdentity that represent SecurityIdentity.
            setAssemblyEvidence = objType.GetField("_SecurityIdentity", BindingFlags.NonPublic Or BindingFlags.Instance)
            setAssemblyEvidence.SetValue(thisDomain, evidence)

            Dim evidence1 As Evidence = Global.System.Threading.Thread.GetDomain().Evidence
        End If

    End Sub


    ''' <summary>
    ''' Polls m_oRibbon every 50 ms for at most 5000 ms, which is up to 100 sleeps. For example, if
    ''' the ribbon arrives at 120 ms, the checks at 0, 50 and 100 ms fail and the loop ends at 150
    ''' ms, logging 150. It runs on the startup thread, so Word's UI thread is not held. On timeout
    ''' it simply returns.
    ''' </summary>
    Private Sub WaitForRibbon()

        Dim nWaitTime As Integer = 0

        Try

            _logger.Debug("WaitForRibbon() called.")

            While m_oRibbon Is Nothing

                'Don't sit here forever, wait a maximum of 5 seconds then stop waiting
                If nWaitTime >= 5000 Then
                    _logger.Debug("WaitForRibbon() has waited the maximum time of 5 seconds. Exiting")
                    Exit Sub
                End If

                System.Threading.Thread.Sleep(50)
                nWaitTime = nWaitTime + 50
            End While

            If m_oRibbon IsNot Nothing Then
                _logger.Debug(String.Format("WaitForRibbon() succesfully captured ribbon after waiting: {0} milliseconds", nWaitTime))
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

    End Sub


#End Region

#Region "Functions"


    '---------------------------------------------------------------------------------------------------
    ' Procedure : ThisAddIn_Startup
    ' Purpose   : Attempt to initialise the addin.
    '---------------------------------------------------------------------------------------------------
    Private Sub ThisAddIn_Startup() Handles Me.Startup

        Dim oAddinStartupThread As Thread

        Try
            ' The SecurityProtocol assignment below replaces the process-wide set rather than
            ' adding to it, so afterwards only TLS 1.2 is enabled for ServicePointManager
            ' connections.
            _logger.Debug("ThisAddIn_Startup called")
            '11/12/2013 Attempting Auto-Update code implement catch for network security issue.
            System.Net.ServicePointManager.SecurityProtocol = (SecurityProtocolType.Tls12)
            System.Windows.Forms.Application.EnableVisualStyles()

            ' Settings are migrated when the stored SettingsVersion differs from the running
            ' assembly version. Upgrade copies the previous settings, the current version is
            ' stored, and the save means the next start skips this step. A stored value that is
            ' not a version string makes New Version throw; the Catch then logs it and the startup
            ' thread below never starts.
            If New Version(My.Settings.SettingsVersion) <> My.Application.Info.Version Then
                ' New app version detected, so we need to reset/migrate previous user settings (migrate from previous users settings location to new user settings location)
                Dim settings As My.MySettings = My.Settings
                settings.Upgrade()
                settings.SettingsVersion = My.Application.Info.Version.ToString()
                settings.Save()
            End If

            'To ensure that the add-in starts up properly, the initialisation runs on its own
            'thread.  We need not bother with waiting, because the function called at the
            'ThisAddIn_Shutdown phase is a clean up function that does not require the
            'initialisation phase to have completed.
            oAddinStartupThread = New Thread(AddressOf ThisAddinDelayedStartup)

            ' The thread is not joined, so Startup returns at once and initialisation continues in
            ' the background. Word events can therefore fire before m_bAddinActive is set.
            oAddinStartupThread.Start()

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the static SessionSwitch subscription first, then lets AddinAccessable clean up. It
    ''' disposes the shared pane collection and clears both application references before disposing
    ''' the add-in.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        RemoveHandler SystemEvents.SessionSwitch, AddressOf SystemEvents_SessionSwitch

        AddinAccessable.CleanUp()

        'Dispose of custom task panes
        If Not IsNothing(Word.LeapCustomTaskPanes) Then
            Word.LeapCustomTaskPanes.Dispose()
            Word.LeapCustomTaskPanes = Nothing
        End If

        m_oWordApplication = Nothing
        Word.WordApplication = Nothing

        MyBase.Dispose()
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Does nothing while the add-in is inactive. Word.DocumentBeforePrint can veto the print. For
    ''' a TalveRexument, fields are updated and asks and fill-ins locked before printing. When
    ''' content-control shading is on, field highlighting is removed for the printout and a one-shot
    ''' timer puts it back after 15 seconds.
    ''' </summary>
    Private Sub Application_DocumentBeforePrint(ByVal doc As Microsoft.Office.Interop.Word.Document, ByRef cancel As Boolean) Handles Application.DocumentBeforePrint
        If m_bAddinActive = True Then
            If Word.DocumentBeforePrint Then
                'Cancel the print action
                cancel = True
                Exit Sub
            End If

            Dim oActiveDoc As TalveRexument = Nothing

            'Force the updating of the document fields
            If Word.ReturnActiveDocumentAsTalveRexument(oActiveDoc, False) = LEAPFunctionResult.Success Then
                ' Fields are refreshed before the print so printed values match the current data;
                ' LockAsksAndFillins follows the update.
                oActiveDoc.WordDocument.Fields.Update()
                oActiveDoc.LockAsksAndFillins()
                If WordMiscellaneous.GetWordSettings.ShadeContentControlFields Then
                    Dim talveRexumentProvider As IWordDocumentProvider = oActiveDoc.GetTalveRexumentInfo

                    ServiceLocator.Resolve(Of IFieldHighlightService).UnhighlightAllFields(talveRexumentProvider)

                    'Workaround. Unhighlighting is not working as intended for empty sections.
                    'So adding a delay before reapplying highlight
                    m_AfterPrintTimer = New System.Timers.Timer With {.AutoReset = False, .Interval = 15000}
                    AddHandler m_AfterPrintTimer.Elapsed, AddressOf AfterPrintTimer_Elapsed
                    m_AfterPrintTimer.Start()
                End If
            End If

        End If
    End Sub

    Private m_AfterPrintTimer As System.Timers.Timer
    ''' <summary>
    ''' Re-highlights fields in whichever document is active when the timer fires, which need not be
    ''' the one that was printed. Nothing happens if that document is not a TalveRexument. VB's
    ''' relaxed delegate conversion accepts this parameterless method for Elapsed.
    ''' </summary>
    Private Sub AfterPrintTimer_Elapsed()
        Dim oActiveDoc As TalveRexument = Nothing
        If Word.ReturnActiveDocumentAsTalveRexument(oActiveDoc, False) = LEAPFunctionResult.Success Then
            Dim talveRexumentProvider As IWordDocumentProvider = oActiveDoc.GetTalveRexumentInfo
            ServiceLocator.Resolve(Of IFieldHighlightService).HighlightAllFields(talveRexumentProvider)
        End If
    End Sub

    ''' <summary>
    ''' Runs its checks in a fixed order and cancels at the first one that objects: an insert pane
    ''' that refuses to close, an invalid auto-timer, or Word.DocumentBeforeClose. Only when none
    ''' objects are the document's panes closed, wordbill state cleared and, for the last document,
    ''' the idle detector's active document released. The billable attachment check runs before
    ''' everything, even while the add-in is inactive.
    ''' </summary>
    Private Sub Application_DocumentBeforeClose(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByRef Cancel As Boolean) Handles Application.DocumentBeforeClose
        Try
            'AutoTime Email
            AutotimeAttachment.SendXMLIfBillableAttachment(Doc.FullName)

            If m_bAddinActive = False Then
                'Exit without action
                Exit Sub
            End If

            'Secondary Check to ensure Robin Custom Panes does not throw the wrong ucInsert during document save.
            'If the Robin Insert Pane cannot be closed, cancel the close
            If Not CanCloseRobinInsertPane().Result Then
                ' The pane check above blocks Word's event thread on Result until the asynchronous
                ' CanClose completes. It looks the pane up from the active document, not from Doc.
                Cancel = True
                Exit Sub
            End If

            ' isTimerValid is shared, so an invalid timer reported for one document blocks closing
            ' every document until a later validation event sets it back to True.
            If Not isTimerValid Then
                Dim resources = GetResources()
                Dim cultureResourceSet As ResourceSet = resources.cultureResources
                Dim defaultResourceSet As ResourceSet = resources.defaultResources
                CustomMessageBoxWindow.ShowCustomMessageBox(New CustomMessageBoxInput With {
                    .WindowTitle = LanguageUtils.GetResourceString("customMessageBox_InvalidAutoTimer_Title", cultureResourceSet, defaultResourceSet),
                    .Message = LanguageUtils.GetResourceString("customMessageBox_InvalidAutoTimer_Message", cultureResourceSet, defaultResourceSet),
                    .Button = CustomMessageBoxButton.OK,
                    .Icon = System.Windows.MessageBoxImage.Error
                    }
                )
                Cancel = True
                Exit Sub
            End If

            ' Word.DocumentBeforeClose gets the last veto, after the pane and timer checks and
            ' before any pane cleanup.
            If Word.DocumentBeforeClose Then
                'Cancel the close
                Cancel = True
                Exit Sub
            End If
            ' The GUID is read from Doc, so panes are matched to the document being closed.
            Dim strGUID As String = LEAPWordCustomPartTools.ReadElementValueUsingDocument(Doc, LEAP_GUID)

            'Error! 11/09/2018 Need to ensure several task panes are closed.
            If Not strGUID = String.Empty Then
                ' The GUID comes from Doc itself, so only panes of the closing document are
                ' closed. New Guid throws on a malformed value; the outer Catch then logs and
                ' shows it, and the close goes ahead without the remaining cleanup.
                EnsureTaskPanesAreClosed(New Guid(strGUID))
            End If

            WordBill.LanmeVo_DocumentBeforeClose()


            If Not IsNothing(m_octpWordbillInsertTable) Then
                m_octpWordbillInsertTable.Visible = False
                Word.LeapCustomTaskPanes.Remove(m_octpWordbillInsertTable)
                m_octpWordbillInsertTable.Dispose()
                ' Clearing the reference makes the next ShowLanmeVoInsertForm build a new pane
                ' with the current wordbill data.
                m_octpWordbillInsertTable = Nothing
            End If

            ' Hidden and the reference dropped. Unlike the wordbill pane above, it is left in
            ' LeapCustomTaskPanes.
            If Not IsNothing(m_octpInvoiceInsertField) Then
                m_octpInvoiceInsertField.Visible = False
                m_octpInvoiceInsertField = Nothing
            End If


            'When the last document is closed
            'We need to stop the document timer running
            If (Cancel = False) And (WordApplication.Documents.Count = 1) Then
                ' During DocumentBeforeClose the closing document is still counted, so a count of
                ' 1 means it is the last open document. ClearActiveDocument(False) then releases
                ' the idle detector's active document.
                IdleDetectionServiceManager.Instance.ClearActiveDocument(False)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Word raises DocumentChange when the active document switches, opens or closes, and each time
    ''' the ribbon is recomputed for the new active document.
    ''' </summary>
    Private Sub Application_DocumentChange() Handles Application.DocumentChange
        ShowHideControls()
    End Sub

    ''' <summary>
    ''' Each opened document is checked as a possible billable attachment by its folder path and
    ''' recorded with NonTalveRexumentService by full name. Only while the add-in is active is it
    ''' wrapped in a Word2013Document, added to g_oDocuments (the list ManuallyActivateApplication
    ''' searches) and idle detection started. Errors are logged and shown.
    ''' </summary>
    Private Sub Application_DocumentOpen(ByVal document As Microsoft.Office.Interop.Word.Document) Handles Application.DocumentOpen
        _logger.Debug($"Application_DocumentOpen:{document.Name}")

        Dim wordDocument As Word2013Document = Nothing
        Try
            'When a user opens a Word attachment in the email client, an email is sent to
            'the sender automatically.
            AutotimeAttachment.CheckIfBillableAttachment(document.Path)

            Dim documentAdded As Boolean = NonTalveRexumentService.Instance.AddDocument(document.FullName)
            _logger.Debug($"Application_DocumentOpen: DocumentAdded = {documentAdded} Name = {document.Name}")

            If m_bAddinActive Then
                ' The wrapper is what ManuallyActivateApplication later finds by comparing against
                ' the active document.
                wordDocument = New Word2013Document(document)
                mWord2013Miscellaneous.g_oDocuments.Add(wordDocument)
                StartIdleDetection()
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
        wordDocument = Nothing
    End Sub

    ''' <summary>
    ''' Initialises the idle-detection singleton only if HasBeenInitialized is False; later calls
    ''' just log. The idle time setting is in minutes, so 5 minutes gives 5 × 60 × 1000 = 300,000
    ''' ms. The 5,000 ms value is passed as the timeout, and the two callbacks are bound to this
    ''' add-in instance.
    ''' </summary>
    Private Sub StartIdleDetection()
        _logger.Debug("StartIdleDetection")
        If IdleDetectionServiceManager.Instance.HasBeenInitialized = False Then
            Dim idleTimeMilliseconds = WordMiscellaneous.GetGeneralSettings.AutoTimeIdleTimeInMinutes * 60 * 1000
            Dim timeOutMilliseconds As Double = 5 * 1000
            IdleDetectionServiceManager.Instance.Initialize(AddressOf OnIdleTime, AddressOf OnActivityResumption, idleTimeMilliseconds, timeOutMilliseconds)
        End If
    End Sub

    Private Sub Application_Quit() Handles Application.Quit
        If m_bAddinActive Then
            ' When you close the last document, Quit event gets raised even before DocumentBeforeClose
            Word.ApplicationQuit()
        End If
    End Sub

    ''' <summary>
    ''' Registers and wraps every new document, whether or not the add-in is active, then makes sure
    ''' idle detection is running. There is no Try here, so an exception goes back to Word's event
    ''' call.
    ''' </summary>
    Private Sub Application_NewDocument(ByVal document As Microsoft.Office.Interop.Word.Document) Handles Application.NewDocument
        Dim documentAdded As Boolean = NonTalveRexumentService.Instance.AddDocument(document.FullName)
        _logger.Debug($"Application_NewDocument: DocumentAdded = {documentAdded} Name = {document.Name}")
        Dim wordDocument As Word2013Document = New Word2013Document(document)
        mWord2013Miscellaneous.g_oDocuments.Add(wordDocument)
        StartIdleDetection()
    End Sub

    ''' <summary>
    ''' Ignored while Word is hidden. For an active document that is not a TalveRexument, a thread
    ''' tracks a possible rename. For the active TalveRexument, outside an add-in save, a Save As
    ''' request is replaced by Word.FileSaveAs and Word's save is cancelled. A plain save is
    ''' followed up on an STA thread by Handle_WaitForAfterSave.
    ''' </summary>
    Private Sub Application_DocumentBeforeSave(ByVal Doc As Microsoft.Office.Interop.Word.Document, ByRef SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles Application.DocumentBeforeSave
        If Not Application.Visible Then
            Exit Sub
        End If

        Dim talveRex As TalveRexument = Nothing
        ' The type test looks at the active document, while the work below uses Doc. The second
        ' branch also checks that Doc is the active document and is itself a TalveRexument.
        If Word.ReturnActiveDocumentAsTalveRexument(talveRex, False) = LEAPFunctionResult.Failure Then
            Dim thread As New Thread(AddressOf Handle_WaitForAfterSaveOfNonTalveRexument)

            ' The full name is captured now, before Word can rename the file, so the thread can
            ' compare it with the name after the save.
            thread.Start(New DocumentNameChangeInfo(Doc.FullName, Doc))
        Else
            ' Saves started while Word.DocumentSaveInProgress is set pass straight through to Word
            ' without interception.
            If Doc.DocID = Application.ActiveDocument.DocID AndAlso
                Word.IsDocumentATalveRexument(Doc) AndAlso
                Not Word.DocumentSaveInProgress Then

                'This fires twice, once for when the save actually occurs, once for when the user hits the save button and the filename
                'dialog shows.  The SaveAsUI on the first one is set to false.
                '
                'If the document is saved through the default word interface (on the File ribbon) then
                'show the wrapper dialog
                If SaveAsUI Then
                    ' The wrapper dialog replaces Word's own Save As. Setting Cancel stops Word
                    ' from continuing with its dialog afterwards.
                    Word.FileSaveAs()
                    ActivateDefaultRibbon()
                    Cancel = True
                Else
                    'We are saving via the ribbon, therefore spin off a thread to monitor for when Word has completed, then
                    '   - resave
                    '   - trigger an autosave
                    '   - Synchronise as an attachment
                    Dim thread As New Thread(Sub() Handle_WaitForAfterSave(talveRex))

                    ' SetApartmentState must be called before Start; changing it on a started
                    ' thread throws.
                    thread.SetApartmentState(ApartmentState.STA)
                    thread.Start()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits until Word's background save ends or the counter reaches 10,000. Each pass sleeps at
    ''' least 1 ms, so the cap is at least about 10 seconds. If the document then reports Saved
    ''' under a different full name, the service entry is renamed; for example, a Save As from an
    ''' unsaved Document1 to a file path moves the entry. An unfinished or cancelled save changes
    ''' nothing, and errors are only logged.
    ''' </summary>
    Private Sub Handle_WaitForAfterSaveOfNonTalveRexument(docNameChangeInfo As DocumentNameChangeInfo)
        Dim counter As Long = 0

        Try
            Do While WordApplication.BackgroundSavingStatus > 0 AndAlso counter < 10000
                System.Threading.Thread.Sleep(1)
                counter += 1
            Loop

            If docNameChangeInfo.Document.Saved = True Then
                If docNameChangeInfo.OldName <> docNameChangeInfo.Document.FullName Then
                    NonTalveRexumentService.Instance.UpdateDocumentName(docNameChangeInfo.OldName, docNameChangeInfo.Document.FullName)
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same bounded wait. If Word's save went through, the add-in saves again with
    ''' SaveDocumentWithoutClosing, clears IsAutoSave and activates the default tab. If the document
    ''' is still unsaved and writable, AutoSave runs one second later on a pool thread. That task is
    ''' not awaited, so its exceptions do not reach this Catch. A read-only unsaved document gets no
    ''' follow-up.
    ''' </summary>
    Private Sub Handle_WaitForAfterSave(talveRex As TalveRexument)
        Dim counter As Long = 0

        Try
            'Delay this thread until the Word default saving has completed.  This is detectable through the app's
            '.BackgroundSavingStatus property being 0.
            Do While WordApplication.BackgroundSavingStatus > 0 AndAlso counter < 10000
                System.Threading.Thread.Sleep(1)
                counter += 1
            Loop

            ' Saved is True only if Word's own save completed within the wait. A timed-out wait
            ' falls through to the read-only check.
            If talveRex.WordDocument.Saved = True Then
                'We can safely do a word save now as the word save has gone through
                Word.SaveDocumentWithoutClosing()

                talveRex.IsAutoSave = False
                ActivateDefaultRibbon()
            ElseIf Not talveRex.WordDocument.ReadOnly Then
                'In this case, we are waiting for an autosave of Word - we can just issue a save and
                'rely on Word's failrow to prompt the user to save as in the event that the user has
                'entered the metadata, but the document needs to be saved as to set its location
                Task.Run(Async Function()
                             Await Task.Delay(1000)
                             _logger.Debug($"Autosave:{talveRex.Name}")
                             talveRex.AutoSave()
                         End Function)
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True unless all of these hold: the active document has a GUID, a pane is registered
    ''' under it, its control's exact type is ucInsertPane, and that control's CanClose returns
    ''' False. The exact-type test means a subclass of ucInsertPane is not asked.
    ''' DocumentBeforeClose blocks on the returned task's Result.
    ''' </summary>
    Public Shared Async Function CanCloseRobinInsertPane() As Task(Of Boolean)
        Dim strGUID As String = LEAPWordCustomPartTools.ReadElementValueUsingDocument(m_oWordApplication.ActiveDocument, LEAP_GUID)

        If strGUID <> String.Empty Then
            Dim oInsertPane As CustomTaskPane = mWord2013Miscellaneous.ReturnCustomTaskPane(strGUID)
            If oInsertPane IsNot Nothing AndAlso oInsertPane.Control.GetType Is GetType(ucInsertPane) Then
                Return Await DirectCast(oInsertPane.Control, ucInsertPane).CanClose()
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Handles every pane's VisibleChanged. Showing a pane does nothing, while hiding one closes
    ''' and disposes it, saves its width and ends conditional-field editing in the active document.
    ''' If the pane is a ucInsertPane that refuses to close, a one-shot 100 ms timer re-shows it
    ''' through Timer_Elapsed instead. Errors are logged at Debug level only.
    ''' </summary>
    Private Shared Async Sub InsertField_VisibleChanged(sender As Object, e As EventArgs)

        Dim oInsertTaskPane As CustomTaskPane = DirectCast(sender, CustomTaskPane)

        Try
            If IsNothing(oInsertTaskPane) Then Return

            If oInsertTaskPane.Visible Then Return

            ' Only an exact ucInsertPane is asked; other pane controls are closed without a
            ' CanClose check.
            If oInsertTaskPane.Control.GetType Is GetType(ucInsertPane) Then
                If Await DirectCast(oInsertTaskPane.Control, ucInsertPane).CanClose() = False Then
                    ' The new timer replaces the shared taskPaneTimer field; Timer_Elapsed
                    ' disposes the timer that fired through its sender.
                    taskPaneTimer = New System.Timers.Timer()
                    taskPaneTimer.Interval = 100
                    taskPaneTimer.AutoReset = False
                    AddHandler taskPaneTimer.Elapsed, AddressOf ThisAddIn.Timer_Elapsed
                    taskPaneTimer.Start()
                    Exit Sub
                End If
            End If

            CloseCustomTaskPane(oInsertTaskPane)

            Dim oDoc As TalveRexument = Nothing
            If Word.ReturnActiveDocumentAsTalveRexument(oDoc, False) = LEAPFunctionResult.Success Then
                ' Closing the pane also ends any conditional-field edit view left open in the
                ' active document.
                If oDoc.ConditionalFieldViewManager.EditView Then
                    oDoc.ConditionalFieldViewManager.EndEditing("")
                End If
            End If
        Catch ex As Exception
            _logger.Debug(ex)
        End Try

    End Sub

#End Region



#Region "Show/Hide ribbon"

    ''' <summary>
    ''' Setting the context also drives the ribbon: the recovery group is visible exactly when a
    ''' context is present, and the recovery button's Tag carries it. The setter uses m_oRibbon
    ''' without a null check, so it must only be set once the ribbon exists.
    ''' ShowToolbarRecoveryControls checks this before setting it.
    ''' </summary>
    Public Shared Property RecoverToolbarContext As ToolbarRecoveryContext
        Get
            Return m_oRecoverToolbarContext
        End Get
        Set(value As ToolbarRecoveryContext)
            m_oRecoverToolbarContext = value

            With m_oRibbon
                .TabHome_grpRecoverToolbar.Visible = (value IsNot Nothing)
                .TabHomeRecoverToolbar_btnRecoverToolbar.Tag = value
            End With
        End Set
    End Property

    Private Shared m_oRecoverToolbarContext As ToolbarRecoveryContext = Nothing

    ''' <summary>
    ''' The flag is forced to False before use, so the spell-checker and save-normal buttons are
    ''' hidden on every repaint.
    ''' </summary>
    Private Shared Sub ConfigureRibbonForAppropriateApplication()
        Dim bEnableRibbonControls As Boolean = True
        Try
            'Add variations for instance specific controls that need to be
            'disabled/hidden here before the general enable disable 
            'false = disable, true= enable
            bEnableRibbonControls = False

            With m_oRibbon
                '''''''''''''''''''''
                'Main Ribbon
                '''''''''''''''''''''
                'Doc Control
                .RenmeNiaAdvancedFunctions_btnLeapSpellChecker.Visible = bEnableRibbonControls
                .RenmeNiaAdvancedFunctions_btnSaveNormal.Visible = bEnableRibbonControls

            End With

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub
#End Region

#Region "Function states"

    ''' <summary>
    ''' Holds the most recent re-show timer created in InsertField_VisibleChanged.
    ''' </summary>
    Private Shared taskPaneTimer As System.Timers.Timer

    ''' <summary>
    ''' Fires once, on a thread-pool thread, 100 ms after a pane refused to close. It disposes the
    ''' timer and makes the active document's pane visible again. That raises VisibleChanged with
    ''' Visible True, which InsertField_VisibleChanged ignores, so there is no loop. If the active
    ''' document changed in the meantime, the lookup targets the new document's pane.
    ''' </summary>
    Private Shared Sub Timer_Elapsed(ByVal sender As Object, ByVal e As EventArgs)

        DirectCast(sender, System.Timers.Timer).Dispose()
        Dim oInsertPane As CustomTaskPane
        oInsertPane = mWord2013Miscellaneous.ReturnCustomTaskPane(LEAPWordCustomPartTools.ReadElementValueUsingDocument(m_oWordApplication.ActiveDocument, LEAP_GUID))
        If oInsertPane Is Nothing = False Then oInsertPane.Visible = True

    End Sub

    Public Shared ReadOnly Property ConvertToNewFields() As Boolean
        Get
            Return False
        End Get
    End Property

    ' Robin: Show Insert view
    Public Shared Sub ShowInsertFieldsPane(Optional currentTab As String = "", Optional options As Dictionary(Of String, Object) = Nothing, Optional ribbonAction As String = "")
        ' Shows the insert-fields pane for the active TalveRexument and creates it only when none
        ' exists. An existing pane ends the Try with Exit Sub, but the Finally still runs with
        ' oInsertPane set, so the open pane is re-sized, made visible and given the auto-time
        ' options again. A legacy ucInsert pane on the same document is removed first. The status
        ' form is always hidden in Finally.
        Dim facadeService As WPFCustomPaneFacadeService
        Dim listOfTaskPanes As System.Collections.Generic.List(Of CustomTaskPane) = New List(Of CustomTaskPane)
        Dim oInsertPane As CustomTaskPane = Nothing

        facadeService = New WPFCustomPaneFacadeService()
        Dim input As New AutoTimeActivityUserControlInput()

        Dim resources = GetResources()
        Dim cultureResourceSet As ResourceSet = resources.cultureResources
        Dim defaultResourceSet As ResourceSet = resources.defaultResources
        Try

            StatusForm.StatusFormShow(LanguageUtils.GetResourceString("statusForm_Loading_Message", cultureResourceSet, defaultResourceSet))

            'Check if Insert Form already open
            Dim currentDoc As TalveRexument = Nothing
            ' Failure to resolve the active document becomes an exception so the Catch reports it.
            ' The Finally then has no pane and only hides the status form.
            If Word.ReturnActiveDocumentAsTalveRexument(currentDoc, True) = LEAPFunctionResult.Failure Then
                Throw New ApplicationException("Cannot retrieve active document")
            End If

            listOfTaskPanes = mWord2013Miscellaneous.ReturnCustomTaskPanes(currentDoc.InternalGUID.ToString)

            If Not IsNothing(listOfTaskPanes) AndAlso listOfTaskPanes.Count > 0 Then
                'Find out if the Insert pane is open....
                oInsertPane = listOfTaskPanes.Find(Function(p) facadeService.IsInsertFieldsPane(p.Control))
                If oInsertPane IsNot Nothing Then
                    Exit Sub
                End If
                Dim oLegacyInsertPane As CustomTaskPane =
                    listOfTaskPanes.Find(Function(p) p.Control.GetType Is GetType(ucInsert))

                ' The legacy pane is removed from the collection but not disposed here.
                If oLegacyInsertPane IsNot Nothing Then
                    'Close InsertPane
                    LEAPCustomTaskPanes.Remove(oLegacyInsertPane)
                End If
            End If
            ' Auto-time applies only when the document has no time-tracker override, belongs to a
            ' time-recorded matter and is not a precedent, and only while AutoTimeEnabled is on.
            ' ShowHideAutomationControls uses the same test for the activity group. The result is
            ' stored on the document, so the Finally block can read it from a fresh lookup.
            currentDoc.allowsAutoTimeDetection = (Not currentDoc.TimeTrackerOverride) AndAlso currentDoc.TimeRecordedMatter AndAlso AutoTimeEnabled AndAlso Not currentDoc.IsPrecedent

            Dim oInsertCTPInput = New InsertFieldsPaneInput()
            oInsertCTPInput.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
            oInsertCTPInput.CurrentDocument = currentDoc.GetTalveRexumentInfo()
            oInsertCTPInput.ContentDevelopmentEnabled = BrilaTro.My.AutomationSettings.ContentDevelopmentEnabled
            oInsertCTPInput.AutoTimeActivityEnabled = currentDoc.allowsAutoTimeDetection
            oInsertCTPInput.LeapEventsService = currentDoc.LeapEventsService

            ' The facade builds the pane control from this input; the pane is added to the shared
            ' collection under a localised title.
            Dim insertFieldsPaneUserControl As System.Windows.Forms.UserControl = facadeService.CreateInsertFieldsTaskPane(oInsertCTPInput)
            Dim title = LanguageUtils.GetResourceString("insertFieldsPane_Title", cultureResourceSet, defaultResourceSet)

            ' The VisibleChanged handler is what turns hiding this pane into closing and disposing
            ' it.
            oInsertPane = Word.LeapCustomTaskPanes.Add(insertFieldsPaneUserControl, title)
            AddHandler oInsertPane.VisibleChanged, AddressOf InsertField_VisibleChanged
            insertFieldsPaneUserControl = Nothing


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            ' The caller's options receive the AutoTimeActivityInput entry. Dictionary.Add throws
            ' if the caller already supplied that key.
            If options Is Nothing Then
                options = New Dictionary(Of String, Object)
            End If
            If Not IsNothing(oInsertPane) Then

                ' The document is fetched again because currentDoc is declared inside the Try and
                ' is out of scope in Finally.
                Dim currentDocument = GetCurrentTalveRexument()

                If currentDocument.allowsAutoTimeDetection Then
                    input = AddAdvanceActivityProperties(currentDocument, ribbonAction)
                    options.Add("AutoTimeActivityInput", input)
                    If Not String.IsNullOrEmpty(currentTab) Then
                        facadeService.SetInsertFieldCurrentTab(oInsertPane.Control, currentTab, options)
                    End If
                    facadeService.SetAutoTimeActivityOptions(oInsertPane.Control, options)
                    ' Each subscribe helper checks Contains first, so reopening the pane does not
                    ' add duplicate handlers.
                    SubscribeToAutoTimeActivityUpdatedEvent(currentDocument)
                    SubscribeToTimerStateChangeEvent()
                    SubscribeToTimerValueValidationEvent()
                    SubscribeToTimerRestartCheckEvent()
                ElseIf Not String.IsNullOrEmpty(currentTab) Then
                    facadeService.SetInsertFieldCurrentTab(oInsertPane.Control, currentTab, options)
                End If


                ' Width never drops below 460: a saved width of 300 gives 460, and a saved width
                ' of 520 stays 520.
                oInsertPane.Width = GetInsertPaneWidth()
                oInsertPane.Visible = True
                listOfTaskPanes = Nothing
                oInsertPane = Nothing
            End If
            StatusForm.StatusFormHide()
        End Try


    End Sub
    ''' <summary>
    ''' Subscribes HandleAutoTimeActivityUpdatedEvent to AutoTimeActivityUpdatedEvent at most once.
    ''' Failures are logged at Debug level only.
    ''' </summary>
    Public Shared Sub SubscribeToAutoTimeActivityUpdatedEvent(oTalveRex As TalveRexument)
        Try
            ' Subscribe to the AutoTimeActivityUpdatedEvent
            Dim autoTimeEvent = EventAggregatorService.Instance.GetEvent(Of AutoTimeActivityUpdatedEvent)()
            If Not autoTimeEvent.Contains(AddressOf HandleAutoTimeActivityUpdatedEvent) Then autoTimeEvent.Subscribe(AddressOf HandleAutoTimeActivityUpdatedEvent)
        Catch ex As Exception
            _logger.Debug(ex, "Error subscribing to event.")
        End Try
    End Sub
    ''' <summary>
    ''' Creates a Prism event aggregator when none is registered yet, then subscribes the payload
    ''' overload of HandleTimerStateChangedEvent once; Contains prevents a second subscription when
    ''' the pane is reopened.
    ''' </summary>
    Public Shared Sub SubscribeToTimerStateChangeEvent()
        Try
            ' Subscribe to the TimerStateChangedEvent
            Dim eventAggregator = EventAggregatorService.Instance

            If eventAggregator Is Nothing Then
                EventAggregatorService.Initialize(New Prism.Events.EventAggregator())
                eventAggregator = EventAggregatorService.Instance
            End If

            Dim stateEvent = eventAggregator.GetEvent(Of EventAggregatorService.TimerStateChangedEvent)()
            If Not stateEvent.Contains(AddressOf HandleTimerStateChangedEvent) Then stateEvent.Subscribe(AddressOf HandleTimerStateChangedEvent)
        Catch ex As Exception
            _logger.Debug(ex, "Error subscribing to event.")
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same on-demand aggregator. AddressOf HandleTimerStateChangedEvent is resolved
    ''' against ValidateTimerValueEvent's delegate type, so the overload whose parameter matches
    ''' that payload is bound. The Boolean overload is the one that updates isTimerValid.
    ''' </summary>
    Public Shared Sub SubscribeToTimerValueValidationEvent()
        Try
            ' Subscribe to the ValidateTimerValueEvent
            Dim eventAggregator = EventAggregatorService.Instance

            If eventAggregator Is Nothing Then
                EventAggregatorService.Initialize(New Prism.Events.EventAggregator())
                eventAggregator = EventAggregatorService.Instance
            End If

            Dim validateEvent = eventAggregator.GetEvent(Of ElriZa.Robin.AutoTimeActivityProperties.ValidateTimerValueEvent)()
            If Not validateEvent.Contains(AddressOf HandleTimerStateChangedEvent) Then validateEvent.Subscribe(AddressOf HandleTimerStateChangedEvent)
        Catch ex As Exception
            _logger.Debug(ex, "Error subscribing to event.")
        End Try
    End Sub

    ''' <summary>
    ''' Same on-demand aggregator and single subscription, this time for TimerRestartCheckEvent.
    ''' </summary>
    Public Shared Sub SubscribeToTimerRestartCheckEvent()
        Try
            ' Subscribe to the TimerRestartCheckEvent
            Dim eventAggregator = EventAggregatorService.Instance

            If eventAggregator Is Nothing Then
                EventAggregatorService.Initialize(New Prism.Events.EventAggregator())
                eventAggregator = EventAggregatorService.Instance
            End If

            Dim restartEvent = eventAggregator.GetEvent(Of ElriZa.Robin.AutoTimeActivityProperties.TimerRestartCheckEvent)()
            If Not restartEvent.Contains(AddressOf HandleTimerRestartCheckEvent) Then restartEvent.Subscribe(AddressOf HandleTimerRestartCheckEvent)
        Catch ex As Exception
            _logger.Debug(ex, "Error subscribing to event.")
        End Try
    End Sub

    ''' <summary>
    ''' Applies an output published by the auto-time pane to the active TalveRexument. A Nothing
    ''' output is ignored silently; an unresolvable document is ignored with a Debug entry.
    ''' </summary>
    Public Shared Sub HandleAutoTimeActivityUpdatedEvent(output As AutoTimeActivityUserControlOutput)

        If output Is Nothing Then
            Return
        End If

        Dim currentDocument = GetCurrentTalveRexument()

        If currentDocument Is Nothing Then
            _logger.Debug("Error: Could not retrieve the current leap document")
            Return
        End If

        UpdateDocumentProperties(currentDocument, output)

    End Sub

    ''' <summary>
    ''' Copies a timer state payload onto the active document: paused and original elapsed times,
    ''' the running and manual-pause flags, and IsTimerPaused as the inverse of running. A malformed
    ''' staff id makes New Guid throw, and the Catch skips the rest. In cancel state, the pane
    ''' fragments become one fragment of the paused time. The stopwatch is then rewritten and,
    ''' because TimerIsRunning was just set, started or stopped to match.
    ''' </summary>
    Public Shared Sub HandleTimerStateChangedEvent(payload As EventAggregatorService.TimerStateChangedPayload)
        Try
            If payload IsNot Nothing And (payload.Source Is "Tab") Then
                Dim talveRexument = GetCurrentTalveRexument()
                ' Update the document with the new state and elapsed time in other handler
                Dim isRunning As Boolean = payload.IsTimerRunning
                Dim pausedElapsedTime As TimeSpan = payload.ElapsedTime
                If talveRexument IsNot Nothing Then
                    talveRexument.TimeElapsedWhenStopped = pausedElapsedTime
                    talveRexument.OriginalElapsedTimeWhenPaused = payload.OriginalElapsedTimeWhenPaused
                    TimerIsRunning = isRunning
                    talveRexument.IsTimerRunning = isRunning
                    talveRexument.IsManuallyPaused = payload.IsManuallyPaused
                    If payload.IsTimerRunning Then
                        talveRexument.IsTimerPaused = False
                    Else
                        talveRexument.IsTimerPaused = True
                    End If
                    If Not String.IsNullOrEmpty(payload.TimeRecordingStaffId) Then
                        talveRexument.StaffGUID = New Guid(payload.TimeRecordingStaffId)
                    End If
                    If payload.IsTimerInCancelState Then
                        talveRexument.ActiveTimeFragmentsFromAutoTimerPane.Clear()
                        talveRexument.ActiveTimeFragmentsFromAutoTimerPane.Add(New ActiveTimeFragment(DateTime.Now, pausedElapsedTime))
                    End If
                    ' TimerIsRunning was assigned a few lines above, so UpdateStopwatchElapsed
                    ' restarts the stopwatch exactly when this payload says the timer runs.
                    UpdateStopwatchElapsed(talveRexument.TimeEntry, pausedElapsedTime)
                    If _ribbon IsNot Nothing Then
                        _ribbon.UpdateStartTimerButton(isRunning)
                    End If
                    _logger.Debug($"TimerStateChangedEvent received. IsRunning: {isRunning}, Source: {payload.Source}, Timestamp: {payload.ElapsedTime}")
                Else
                    _logger.Debug("Error: Could not retrieve the current leap document")
                End If
            Else
                _logger.Debug("TimerStateChangedEvent received null or invalid payload.")
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the timer validation result. It sets the shared isTimerValid, which gates closing
    ''' every document, and the active document's IsTimerValid. With no resolvable document, neither
    ''' changes.
    ''' </summary>
    Private Shared Sub HandleTimerStateChangedEvent(output As Boolean)
        Dim currentDocument = GetCurrentTalveRexument()
        If currentDocument IsNot Nothing Then
            isTimerValid = output
            currentDocument.IsTimerValid = output
        End If
    End Sub

    ''' <summary>
    ''' Applies a restart-check payload only when the active document's own IsTimerValid is True,
    ''' copying the running flag and last update time. Otherwise only a Debug entry is written.
    ''' </summary>
    Public Shared Sub HandleTimerRestartCheckEvent(payload As EventAggregatorService.TimerRestartPayload)
        Try
            Dim talveRexument = GetCurrentTalveRexument()
            If payload IsNot Nothing And talveRexument IsNot Nothing AndAlso talveRexument.IsTimerValid Then
                talveRexument.IsTimerRunning = payload.IsTimerRunning
                talveRexument.TimerLastUpdatedAt = payload.TimerLastUpdatedAt
                _logger.Debug($"TimerRestartCheckEvent received. IsRunning: {payload.IsTimerRunning}, TimerLastUpdatedAt: {payload.TimerLastUpdatedAt}")
            Else
                _logger.Debug("TimerRestartCheckEvent received null or invalid payload.")
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the pane output as AutoTimeOverrides stamped with the current time. A confirmed
    ''' elapsed time replaces the pane fragments with one fragment of that time. The stopwatch is
    ''' rewritten to TimeElapsed but started or stopped according to the shared TimerIsRunning, not
    ''' the output's flag.
    ''' </summary>
    Private Shared Sub UpdateDocumentProperties(currentDocument As TalveRexument, result As AutoTimeActivityUserControlOutput)
        currentDocument.OriginalElapsedTimeWhenPaused = result.OriginalElapsedTimeWhenPaused
        currentDocument.AdvancedActivityProperties = New AutoTimeOverrides() With {
            .TimeRecordingStaffId = result.TimeRecordingStaffId,
            .TimeElapsed = result.TimeElapsed,
            .LastUpdateTime = DateTime.Now
        }
        If result.ElapsedTimeConfimed Then
            currentDocument.ActiveTimeFragmentsFromAutoTimerPane.Clear()
            currentDocument.ActiveTimeFragmentsFromAutoTimerPane.Add(New ActiveTimeFragment(DateTime.Now, result.TimeElapsed))
        End If

        UpdateStopwatchElapsed(currentDocument.TimeEntry, result.TimeElapsed)
        ' Running is inferred from a positive TimeElapsed and compared with the output's flag;
        ' only a mismatch touches the ribbon and document. For example, 00:12:00 infers True, so
        ' an output with IsTimerRunning False calls UpdateStartTimerButton(False) and sets the
        ' document flag False. Zero elapsed with IsTimerRunning True does the reverse. Matching
        ' values change nothing.
        Dim isRunning = If(currentDocument.AdvancedActivityProperties IsNot Nothing AndAlso currentDocument.AdvancedActivityProperties.TimeElapsed > TimeSpan.Zero, True, False)
        If _ribbon IsNot Nothing AndAlso result.IsTimerRunning <> isRunning Then
            _ribbon.UpdateStartTimerButton(result.IsTimerRunning)
            currentDocument.IsTimerRunning = result.IsTimerRunning
        End If
    End Sub

    ''' <summary>
    ''' Rewrites a Stopwatch's accumulated time through its private elapsed field, which this code
    ''' fills in Stopwatch ticks. TimeSpan has 10,000,000 ticks per second, so the value is scaled
    ''' by Frequency / TicksPerSecond. For example, 90 s is 900,000,000 ticks: with Frequency
    ''' 10,000,000 it stays 900,000,000, and with 3,000,000 it becomes 270,000,000. If the field is
    ''' not found, only an error is logged.
    ''' </summary>
    Private Shared Sub UpdateStopwatchElapsed(stopwatch As Stopwatch, elapsedTime As TimeSpan)

        Dim elapsedField = GetType(Stopwatch).GetField("elapsed", BindingFlags.NonPublic Or BindingFlags.Instance)
        If elapsedField IsNot Nothing Then
            stopwatch.Reset()
            ' VB's / yields a Double here, and CLng rounds the scaled value to the nearest whole
            ' tick. Reset just above stopped the watch before the write.
            elapsedField.SetValue(stopwatch, CLng(elapsedTime.Ticks * (System.Diagnostics.Stopwatch.Frequency / TimeSpan.TicksPerSecond)))
            If TimerIsRunning Then stopwatch.Start() Else stopwatch.Stop()
        Else
            _logger.Error("Couldn't update odcument timer elapsed time")
        End If
    End Sub

    ''' <summary>
    ''' Builds the auto-time pane input from the document. isRunning is True for any ribbon action
    ''' except "Pause": an empty action gives True, while "Pause" gives False and
    ''' IsInitiallyPausedFromRibbon True. A Nothing document returns Nothing. After an exception,
    ''' the partly filled input is still returned.
    ''' </summary>
    Public Shared Function AddAdvanceActivityProperties(currentDocument As TalveRexument, ribbonAction As String) As AutoTimeActivityUserControlInput
        Dim uiService As IUIApplicationFacadeService = New UIApplicationFacadeService()
        Dim input As New AutoTimeActivityUserControlInput()
        Try

            Dim isRunning As Boolean = ribbonAction <> "Pause"

            If currentDocument Is Nothing Then
                Return Nothing
            Else
                input.AccessToken = currentDocument.LEAPAuthToken
                input.TimeElapsed = currentDocument.TimeEntry.Elapsed
                input.OriginalElapsedTimeWhenPaused = currentDocument.OriginalElapsedTimeWhenPaused
                Dim timeRecordingStaffId As String
                If currentDocument.AdvancedActivityProperties Is Nothing Then
                    ' Until AdvancedActivityProperties exist, the staff id comes from StaffGUID;
                    ' once overrides exist, their staff id wins.
                    timeRecordingStaffId = currentDocument.StaffGUID.ToString()
                Else
                    timeRecordingStaffId = currentDocument.AdvancedActivityProperties.TimeRecordingStaffId
                    ' With overrides present and the timer running, the current elapsed time is
                    ' also recorded as the stopped value.
                    If isRunning Then currentDocument.TimeElapsedWhenStopped = input.TimeElapsed
                End If
                input.TimeRecordingStaffId = timeRecordingStaffId
                input.IsTimerRunning = isRunning
                input.CurrentDocument = currentDocument.GetTalveRexumentInfo()
                input.RibbonAction = ribbonAction
                input.IsInitiallyPausedFromRibbon = Not isRunning
                PreprocessInput(input)
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
        Return input
    End Function

    ''' <summary>
    ''' Uses the stopwatch value only while running with no stopped value recorded. Running with
    ''' TimeSpan.Zero stopped returns timeEntryElapsed, for example 00:07:00. Any other combination,
    ''' such as paused with 00:03:00 stopped, returns the stopped value.
    ''' </summary>
    Private Shared Function CalculateElapsedTime(isRunning As Boolean, timeElapsedWhenStopped As TimeSpan, timeRestarted As DateTime, timeEntryElapsed As TimeSpan) As TimeSpan
        Dim elapsedTime As TimeSpan
        If isRunning And timeElapsedWhenStopped = TimeSpan.Zero Then
            elapsedTime = timeEntryElapsed
        Else
            elapsedTime = timeElapsedWhenStopped
        End If
        Return elapsedTime
    End Function

    ''' <summary>
    ''' Reads the state from the timer button's label. Exactly "Pause Timer" gives False. Any other
    ''' label, or a missing ribbon or button (where the null-conditional chain yields Nothing),
    ''' gives True.
    ''' </summary>
    Public Shared Function IsTimerRunning() As Boolean
        Dim timerRunning As Boolean
        If _ribbon?.RenmeNiaActivity_btnTimer?.Label = "Pause Timer" Then
            timerRunning = False
        Else
            timerRunning = True
        End If
        Return timerRunning
    End Function

    Private Const MINIMUM_INSERTPANE_WIDTH As Integer = 460
    Private Shared Function GetInsertPaneWidth() As Integer
        Return System.Math.Max(My.Settings.CTP_InsertFieldWidth, MINIMUM_INSERTPANE_WIDTH)
    End Function

    ' Robin: Show Insert Clause view
    Public Shared Sub ShowInsertClause()
        ' Shows the insert-clause view for the active TalveRexument. As with the insert-fields
        ' pane, an existing view ends the Try with Exit Sub, and the Finally re-shows it. Width
        ' comes straight from settings, without the 460 minimum. Legacy panes on the document are
        ' left in place.
        Dim moCustomTaskPanes As System.Collections.Generic.List(Of CustomTaskPane) = New List(Of CustomTaskPane)
        Dim oPane As CustomTaskPane = Nothing

        Try
            Dim facadeService As WPFCustomPaneFacadeService

            Dim currentDoc As TalveRexument = Nothing
            If Word.ReturnActiveDocumentAsTalveRexument(currentDoc, True) = LEAPFunctionResult.Failure Then
                Throw New ApplicationException("Cannot retrieve active document")
            End If

            moCustomTaskPanes = mWord2013Miscellaneous.ReturnCustomTaskPanes(currentDoc.InternalGUID.ToString)

            facadeService = New WPFCustomPaneFacadeService()


            If Not IsNothing(moCustomTaskPanes) AndAlso moCustomTaskPanes.Count > 0 Then
                ' Only a pane the facade recognises as the clause view counts; other panes on the
                ' document do not stop a new one from being created.
                oPane = moCustomTaskPanes.Find(Function(p) facadeService.IsInsertClauseView(p.Control))
                If oPane IsNot Nothing Then
                    Exit Sub
                End If
            End If


            Dim insertClauseView As System.Windows.Forms.UserControl
            insertClauseView = facadeService.CreateInsertClauseTaskPane(currentDoc.GetTalveRexumentInfo(), currentDoc.LeapEventsService)

            Dim resources = GetResources()
            Dim cultureResourceSet As ResourceSet = resources.cultureResources
            Dim defaultResourceSet As ResourceSet = resources.defaultResources
            Dim title = LanguageUtils.GetResourceString("insertClauseView_Title", cultureResourceSet, defaultResourceSet)

            oPane = Word.LeapCustomTaskPanes.Add(insertClauseView, title)
            AddHandler oPane.VisibleChanged, AddressOf InsertField_VisibleChanged
            insertClauseView = Nothing


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)

        Finally
            If Not IsNothing(oPane) Then
                oPane.Width = My.Settings.CTP_InsertFieldWidth
                oPane.Visible = True
                oPane = Nothing
                moCustomTaskPanes = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Shows the legacy ucInsert pane for the active document, using the GUID read from the
    ''' document as the pane lookup key and the control's Tag. An existing ucInsert pane is re-shown
    ''' by the Finally after Exit Sub. An insert-fields pane on the same document is removed first,
    ''' so the two are not open together.
    ''' </summary>
    Public Shared Sub ShowDocsInsert()

        Dim sTaskPaneGUID As String = ""
        Dim objWordDoc As Microsoft.Office.Interop.Word.Document = Nothing
        Dim ctpInsert As Microsoft.Office.Tools.CustomTaskPane = Nothing
        Dim clpAllTaskPanes As New List(Of Microsoft.Office.Tools.CustomTaskPane)

        Try
            objWordDoc = m_oWordApplication.ActiveDocument

            sTaskPaneGUID = LEAPWordCustomPartTools.ReadElementValueUsingDocument(objWordDoc, LEAP_GUID)

            'Check if Insert Form already open
            clpAllTaskPanes = mWord2013Miscellaneous.ReturnCustomTaskPanes(sTaskPaneGUID)

            If Not IsNothing(clpAllTaskPanes) AndAlso clpAllTaskPanes.Count > 0 Then
                'Find out if the Insert pane is open....
                ctpInsert = clpAllTaskPanes.Find(Function(p) p.Control.GetType Is GetType(ucInsert))
                If Not ctpInsert Is Nothing Then
                    Exit Sub
                End If

                '13/01/2018 with the introduction of the Robin taskpane the user can sometimes
                '           open a task pane that contains the new insert fields pane which cannot be loaded
                '           with a document which is not saved on desktop or an accounting document - this causes an issue
                Dim facadeService As WPFCustomPaneFacadeService = New WPFCustomPaneFacadeService()
                Dim oInsertCtp As CustomTaskPane = clpAllTaskPanes.Find(Function(p) facadeService.IsInsertFieldsPane(p.Control))
                If Not oInsertCtp Is Nothing Then
                    'Close InsertPane
                    LEAPCustomTaskPanes.Remove(oInsertCtp)
                End If
            End If

            Dim ucWDInsert As New ucInsert
            With ucWDInsert
                ' The control gets the matter GUID, the document, the accounting flag and data,
                ' and an auth token before the pane is added. All of these come from the active
                ' document.
                .MatterGUID = Word.GetDocumentMatterGUID(objWordDoc)
                .WordDocument = objWordDoc
                .IsLegalAccountingDocument = Word.IsActiveDocumentALEAPAccountingDocument
                .LegalAccountingXML = Word.GetActiveDocumentAccountingData
                .AuthToken = Word.GetLEAPAuthTokenForDocument()

                .Tag = sTaskPaneGUID
            End With

            ctpInsert = Word.LeapCustomTaskPanes.Add(ucWDInsert, ApplicationName)
            AddHandler ctpInsert.VisibleChanged, AddressOf InsertField_VisibleChanged

            ucWDInsert = Nothing

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)

        Finally
            If Not IsNothing(ctpInsert) Then
                ctpInsert.Width = My.Settings.CTP_InsertFieldWidth
                ctpInsert.Visible = True
                ctpInsert = Nothing
                clpAllTaskPanes = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Returns True if there is a document open, but no open window. This is a document
    ''' running in the background as a convertor or viewer.
    ''' </summary>
    Private Shared Function ActiveDocumentIsWindowless() As Boolean
        Try
            If WordApplication Is Nothing Then
                Return False
            End If
            If WordApplication.Documents.Count = 0 Then
                Return False
            End If
            Return WordApplication.ActiveDocument.Windows.Count = 0
        Catch
            ' Any COM error while probing counts as not windowless, so ShowHideAutomationControls
            ' goes on to log and repaint.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the active document FullName, or a short marker when none/unavailable.
    ''' Safe for use in logging - never raises.
    ''' </summary>
    Friend Shared Function ActiveDocumentForLog() As String
        Try
            If WordApplication Is Nothing Then
                Return "(no Word application)"
            End If
            If WordApplication.Documents.Count = 0 Then
                Return "(no document open)"
            End If

            Return WordApplication.ActiveDocument.FullName
        Catch ex As Exception
            Return $"(unavailable: {ex.Message})"
        End Try
    End Function

    ' Central function that shows/hides all ribbon buttons/commands for the active document
    Friend Shared Sub ShowHideAutomationControls()

        ' All flags start False, so when the active document does not resolve as a TalveRexument,
        ' every document-specific control below is hidden. The toolbar state is read before the
        ' Try, so an exception from ShowLEAPToolbar reaches the caller.
        Dim bIsPrecedent = False
        Dim bIsDesignDocument = False
        Dim bShowWordbill As Boolean = False
        Dim bIsLOAWord As Boolean = False
        Dim bShowAutoTime As Boolean
        Dim bShowSaveTimeOption As Boolean
        Dim bLEAPControlBarOpen As Boolean = Word.ShowLEAPToolbar()

        Try
            If IsNothing(m_oRibbon) Then
                ' If ribbon is not initialised yet, just don't show or hide the ribbon
                ' Once ribbon is initialised, the ribbon will show/hide correctly based on the
                ' value of bLEAPControlBarOpen.
                Exit Sub
            End If

            ' If current app instance is not in the add-in, then hide all add-in menus & ribbons.
            If m_bAddinActive = False Then
                _logger.Debug("ShowHideAutomationControls() Addin not active, turning everything off.")
                With m_oRibbon
                    .TabHome_grpTalveRexumentControl.Visible = False
                    .TabRenmeNia.Visible = False
                    .TabHome_grpRenmeNia.Visible = False
                    .TabHome_grpRecoverToolbar.Visible = False
                    .TabInsert_grpRenmeNia.Visible = False
                End With

                Exit Sub
            End If

            ' ConfigureRibbonForAppropriateApplication and UpdateSaveToMatterButton run on every
            ' active repaint, before the document is examined.
            ConfigureRibbonForAppropriateApplication()
            'Saving to Matter Mentioned in the Tooltip but not showing in the Docs tab.
            m_oRibbon.UpdateSaveToMatterButton()

            Dim oTalveRex As TalveRexument = Nothing

            If Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, False) = LEAPFunctionResult.Success Then
                bIsPrecedent = oTalveRex.IsPrecedent
                bIsDesignDocument = oTalveRex.RenraRiaDocument
                bShowWordbill = oTalveRex.IsWordBill
                ' Invoice controls show only for an invoice that is also a precedent; wordbill
                ' controls follow IsWordBill alone.
                bIsLOAWord = oTalveRex.IsInvoice AndAlso oTalveRex.IsPrecedent
                Dim isUsingNewFields As Boolean
                isUsingNewFields = oTalveRex.IsUsingNewFields()
                ' Same auto-time test as ShowInsertFieldsPane, so the activity group and the
                ' pane's auto-time tab agree.
                bShowAutoTime = (Not oTalveRex.TimeTrackerOverride) AndAlso oTalveRex.TimeRecordedMatter AndAlso AutoTimeEnabled AndAlso Not oTalveRex.IsPrecedent
                Dim IsEnterprise As Boolean = ServiceLocator.Resolve(Of IFirmService).IsEnterpriseFirm
                Dim isAccountsEnabled As Boolean = ServiceLocator.Resolve(Of IFeatureListService).HasAccounting
                ' Examples of the save-time option: a non-precedent in an enterprise firm shows
                ' it. Otherwise it shows only when accounting is enabled and AutoTime is off. With
                ' AutoTime on, a non-enterprise firm never shows it.
                bShowSaveTimeOption = (Not bIsPrecedent AndAlso IsEnterprise) OrElse (isAccountsEnabled AndAlso Not AutoTimeEnabled)
            Else
                ' Robin: avoid hiding the toolbar when an internal Word action (e.g. FileSaveAs2000 during the save-as
                ' or Open_And_Update flow) is still in the middle of changing the active window/document. In that window
                ' the addin is temporarily unable to resolve the ActiveDocument as a TalveRexument and the ribbon would
                ' otherwise collapse for the duration, even though the eventual target document is registered correctly.
                Dim currentAction = WordActions.ActionInProgress(True)
                ' A non-zero action id means an add-in action is under way. The repaint is skipped
                ' and the ribbon keeps its current state until a later call.
                If currentAction <> 0 Then
                    _logger.Info($"ShowHideAutomationControls: SKIPPED ribbon repaint - action '{currentAction}' " &
                        $"still in progress, document not registered yet. Document={ActiveDocumentForLog()}")
                    Exit Sub
                End If

                ' Documents open with no visible document window (background/container documents) should not
                ' collapse the main toolbar.
                If ActiveDocumentIsWindowless() Then
                    _logger.Info("ShowHideAutomationControls: SKIPPED ribbon repaint - active document " &
                        $"has no window (background/container document). Document={ActiveDocumentForLog()}")
                    Exit Sub
                End If

                ' High-value signal: we got here even though no action is in progress and there is visible
                ' UI-bearing document - meaning the active document genuinely is not (yet) resolved as a
                ' TalveRexument. Include enough detail to diagnose any future regression.
                _logger.Info("ShowHideAutomationControls: active document did not resolve to a TalveRexument. " &
                    $"ShowLEAPToolbar={bLEAPControlBarOpen}, ActionInProgress={currentAction}, " &
                    $"Document={ActiveDocumentForLog()}")
            End If

            ' Recovery counts as active if a context is set or the recovery group is still
            ' visible. Either way, the four main tab and group areas stay hidden.
            Dim recoveringToolbar = (RecoverToolbarContext IsNot Nothing OrElse m_oRibbon.TabHome_grpRecoverToolbar.Visible)

            ' With the toolbar open and no recovery, the add-in tab, the Home control group and
            ' the Insert group show, and the Home add-in group hides. With the toolbar closed,
            ' only the Home add-in group shows. During recovery, all four hide.
            With m_oRibbon
                '''''''''''''''''''''
                'Main Ribbon
                '''''''''''''''''''''
                .TabHome_grpTalveRexumentControl.Visible = bLEAPControlBarOpen AndAlso Not recoveringToolbar
                'Show the ribbon tab when a template is opened directly
                .TabRenmeNia.Visible = bLEAPControlBarOpen AndAlso Not recoveringToolbar

                'Version 9.5, we no longer show groups, instead everything if available is on the Home tab
                .TabHome_grpRenmeNia.Visible = Not bLEAPControlBarOpen AndAlso Not recoveringToolbar

                'Insert
                .TabInsert_grpRenmeNia.Visible = bLEAPControlBarOpen AndAlso Not recoveringToolbar

                ' Email and save-to-matter style commands are hidden for precedents, while
                ' design-document status controls the rename, delete and matter-data buttons.
                .RenmeNiaAdvancedFunctions_mnuEmail.Visible = Not bIsPrecedent ' Not Email menu control
                .RenmeNiaAdvancedFunctions_btnSavePDFToMatter.Visible = Not bIsPrecedent ' Not Save to Matter menu button control for Precedent
                .RenmeNiaAdvancedFunctions_btnSaveACopy.Visible = Not bIsPrecedent
                .RenmeNiaAdvancedFunctions_btnSaveToMatter.Visible = Not bIsPrecedent
                .RenmeNiaEditing_btnChangeMatterData.Visible = bIsDesignDocument ' Only show this on design docs
                'Doc Control
                .RenmeNiaDocumentControl_btnRenameSaveClose.Visible = Not bIsDesignDocument ' Not Rename/Save/Close for Templates
                .TabHomeTalveRexumentControl_btnRename.Visible = Not bIsDesignDocument

                .RenmeNiaDocumentControl_btnDelete.Visible = Not bIsDesignDocument ' Not Delete button for Templates
                .TabHomeTalveRexumentControl_btnDelete.Visible = Not bIsDesignDocument
                .RenmeNiaDocumentControl_btnShareDocument.Visible = Not bIsPrecedent ' Not Share and Track button for Precedent

                'Advanced Options
                .RenmeNiaAdvancedFunctions_btnApplyContainer.Visible = True ' From Version 1.002.xxx Apply Container to shown for Precedent
                .RenmeNiaAdvancedFunctions_btnMultiplePrint.Visible = Not bIsPrecedent ' Not multiple print for Precedent
                .RenmeNiaAdvancedFunctions_btnSpecialPaste.Visible = True 'From Version 1.020.xxx SpecialPaste should be shown for precdent

                'Show Field & Table Field properties only for matching user settings
                Dim contentDevelopmentEnabled = Word.IsContentDevelopmentEnabled
                .btnFormatFields.Visible = contentDevelopmentEnabled
                .btnShowFieldProperties.Visible = contentDevelopmentEnabled
                .btnShowTableFieldProperties.Visible = contentDevelopmentEnabled

                'Mailing Controls
                .RenmeNia_grpMailingControl.Visible = Word.ShowMailingsControls()
                ' Mailing controls and advanced functions are mutually exclusive: one is visible
                ' exactly when the other is not.
                .RenmeNia_grpAdvancedFunctions.Visible = Not .RenmeNia_grpMailingControl.Visible 'If the Mailing controls are visible then hide the advanced functions and vise versa

                ' The navigation images are assigned only when the mailing group is shown.
                If .RenmeNia_grpMailingControl.Visible Then
                    .RenmeNia_grpMailingControl_btnFirstRecord.Image = PublicImages.Image_First
                    .RenmeNia_grpMailingControl_btnLastRecord.Image = PublicImages.Image_Last
                    .RenmeNia_grpMailingControl_btnNextRecord.Image = PublicImages.Image_Next
                    .RenmeNia_grpMailingControl_btnPreviousRecord.Image = PublicImages.Image_Previous
                End If
                'Wordbill
                .TabRenmeNia_grpRenmeNiaExpressWordbill.Visible = bShowWordbill
                .RenmeNiaExpressWordbill_btnInsert.Visible = bShowWordbill
                .RenmeNiaExpressWordbill_btnLaunchTableEditor.Visible = bShowWordbill

                .btnShowInvoiceInsertFieldPane.Visible = bIsLOAWord
                .TabRenmeNia_grpRenmeNiaInvoice.Visible = bIsLOAWord

                'Save to time recording option
                .TabHomeTalveRexumentControl_btnSaveTimeRecording.Visible = bShowSaveTimeOption
                .RenmeNiaDocumentControl_btnSaveTimeRecording.Visible = bShowSaveTimeOption
                'Activity
                .TabRenmeNia_grpRenmeNiaActivity.Visible = bShowAutoTime
                .RenmeNiaActivity_btnIsBillable.Visible = bShowAutoTime
                .TabHomeTalveRexumentControl_btnBillable.Visible = bShowAutoTime
                ' Billable images and labels are set only when AutoTime is on and a TalveRexument
                ' resolved; otherwise they keep their previous values.
                If AutoTimeEnabled AndAlso oTalveRex IsNot Nothing Then
                    ' when active document is a leap doc
                    ' we show proper billable/non-billable labels/images
                    .RenmeNiaActivity_btnIsBillable.Image = IIf(oTalveRex.IsBillable, PublicImages.Image_Toggle_On, PublicImages.Image_Toggle_Off)
                    .TabHomeTalveRexumentControl_btnBillable.Image = IIf(oTalveRex.IsBillable, PublicImages.Image_Toggle_On, PublicImages.Image_Toggle_Off)
                    .RenmeNiaActivity_btnIsBillable.Label = LabelUtils.GetBillableTextFromResourceFile(oTalveRex.IsBillable, HostApplicationTypes.MicrosoftWord, GetResourceManager)
                    .TabHomeTalveRexumentControl_btnBillable.Label = LabelUtils.GetBillableTextFromResourceFile(oTalveRex.IsBillable, HostApplicationTypes.MicrosoftWord, GetResourceManager)

                End If
                .RenmeNiaExpressWordbill_btnInsertRapidPayFooter.Visible = ShowInsertRapidpayButton
            End With

            ' Modify-mode tooltips are chosen from bIsPrecedent, and only while the toolbar is
            ' open. A closed toolbar leaves the SuperTips as they were.
            If bLEAPControlBarOpen Then SetModifyModeTooltips(bIsPrecedent)

            ActivateDefaultRibbon()

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Shows only the toolbar recovery button for the given recovery context during a failed initialization.
    ''' </summary>
    Friend Shared Sub ShowToolbarRecoveryControls(recoveryContext As ToolbarRecoveryContext)
        Try
            If IsNothing(m_oRibbon) Then
                _logger.Info("ShowToolbarRecoveryControls: no ribbon captured - recovery UI cannot be shown. " &
                    $"HasContext={recoveryContext IsNot Nothing}, Document={ActiveDocumentForLog()}")
                Exit Sub
            End If

            ' An inactive add-in discards the recovery context and hides the main areas. Clearing
            ' the context through the property also hides the recovery group.
            If m_bAddinActive = False Then
                _logger.Info("ShowToolbarRecoveryControls: add-in not active. Turning everything off, discarding recovery context. " &
                    $"HasContext={recoveryContext IsNot Nothing}, Document={ActiveDocumentForLog()}")
                With m_oRibbon
                    .TabRenmeNia.Visible = False
                    .TabHome_grpTalveRexumentControl.Visible = False
                    .TabHome_grpRenmeNia.Visible = False
                    .TabInsert_grpRenmeNia.Visible = False
                End With

                RecoverToolbarContext = Nothing

                Exit Sub
            End If

            ' Assigned before branching, so the property setter shows or hides the recovery group;
            ' the branches below handle the other tab and groups.
            RecoverToolbarContext = recoveryContext

            If recoveryContext Is Nothing Then
                ' The context can be set to nothing (clearing the recovery UI) if:
                ' - this add-in ends up recovering (through a toolbar recovery action), clears out the recovery context
                ' - after initialization a document window is activated through Word's standard UI, e.g. on the File
                '   -> Info screen.
                _logger.Debug("Recovery successful. Resuming normal toolbar state.")
                ' With the context now Nothing and the recovery group hidden, the full repaint no
                ' longer treats the toolbar as recovering.
                ShowHideControls()
            Else
                'If the user starts an action during this mode (e.g. selecting a precedent from the document
                'template dialog or the Document control), rely on the standard machinery to try to resolve
                'the initialization error (applying the init deltas and repainting the ribbon).
                _logger.Debug($"Initialization failed (action={recoveryContext.FailedAction}). Turning everything off except toolbar recovery.")
                With m_oRibbon
                    .TabRenmeNia.Visible = False
                    .TabHome_grpTalveRexumentControl.Visible = False
                    .TabHome_grpRenmeNia.Visible = False
                    .TabInsert_grpRenmeNia.Visible = False
                End With
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides the Teams group.
    ''' </summary>
    Public Shared Sub UpdateTeamsTabVisibility(isVisible As Boolean)
        Try
            If Not IsNothing(m_oRibbon) Then
                m_oRibbon.TabRenmeNia_grpTeams.Visible = isVisible
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' False selects the standard tooltip keys and True the _Modify_Tooltip keys, for Save &amp;
    ''' Close, Save and Delete on both the add-in tab and the Home group. m_oRibbon is used without
    ''' a null check; ShowHideAutomationControls calls this only after checking it.
    ''' </summary>
    Friend Shared Sub SetModifyModeTooltips(useModifyModeTips As Boolean)

        Dim resources = GetResources()
        Dim cultureResourceSet As ResourceSet = resources.cultureResources
        Dim defaultResourceSet As ResourceSet = resources.defaultResources

        With m_oRibbon
            If Not useModifyModeTips Then
                .RenmeNiaDocumentControl_btnSaveClose.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSave.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSave_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnDelete.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnDelete_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveClose.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveClose_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSave.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSave_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnDelete.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDelete_Tooltip", cultureResourceSet, defaultResourceSet)
            ElseIf useModifyModeTips Then
                .RenmeNiaDocumentControl_btnSaveClose.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSaveClose_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnSave.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnSave_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
                .RenmeNiaDocumentControl_btnDelete.SuperTip = LanguageUtils.GetResourceString("RenmeNiaDocumentControl_btnDelete_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSaveClose.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSaveClose_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnSave.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnSave_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
                .TabHomeTalveRexumentControl_btnDelete.SuperTip = LanguageUtils.GetResourceString("TabHomeTalveRexumentControl_btnDelete_Modify_Tooltip", cultureResourceSet, defaultResourceSet)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Forwards to ShowHideAutomationControls. Startup, DocumentChange, recovery and after-action
    ''' code call this name.
    ''' </summary>
    Friend Shared Sub ShowHideControls()

        ShowHideAutomationControls()

    End Sub

#End Region
#Region "Wordbill pane"

    ' Wordbill Insert Pane event
    Public Shared Sub ShowLanmeVoInsertForm()

        ' Builds the wordbill pane on first use, loading it with WordBill.LanmeVo data, and reuses
        ' the cached pane afterwards. DocumentBeforeClose resets the cache. Nothing happens while
        ' the add-in is inactive.
        Try

            If m_bAddinActive = False Then Exit Sub

            If IsNothing(m_octpWordbillInsertTable) Then
                Dim oInsert As New LanmeVo.ucInsert
                oInsert.LoadData(WordBill.LanmeVo)

                'Get the width FIRST - even though we do not want to show the task pane yet...
                Dim iCtpWidth = oInsert.Width

                ' The control's own width was read before adding it, so the pane opens at that
                ' width rather than the collection's default.
                m_octpWordbillInsertTable = Word.LeapCustomTaskPanes.Add(oInsert, "Wordbill")
                m_octpWordbillInsertTable.Width = iCtpWidth
                oInsert = Nothing
            End If

            m_octpWordbillInsertTable.Visible = True

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the pane's width to settings before removing and disposing it, so the next insert pane
    ''' opens at that width. Every close routed here, including the bulk close in
    ''' EnsureTaskPanesAreClosed, overwrites the saved width, so the last pane closed wins. Setting
    ''' oPane to Nothing affects only this ByVal copy.
    ''' </summary>
    Private Shared Sub CloseCustomTaskPane(ByVal oPane As Microsoft.Office.Tools.CustomTaskPane)

        Try
            'Save the Width of the task pane so it is remembered
            My.Settings.CTP_InsertFieldWidth = oPane.Width
            My.Settings.Save()
            Word.LeapCustomTaskPanes.Remove(oPane)
            oPane.Dispose()
            oPane = Nothing

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

    End Sub

#End Region

#Region "Remove active pane when doc closed"

    ''' <summary>
    ''' Activates a ribbon tab only when the add-in is active and the active document is one the
    ''' add-in manages. The LEAPTabAsDefault setting picks between the add-in's own tab and Word's
    ''' Home tab. Errors are logged only.
    ''' </summary>
    Friend Shared Sub ActivateDefaultRibbon()
        Try
            If Not m_bAddinActive Then Exit Sub
            'Do not display the toolbar when the active document is not a TalveRexument
            If Not Word.IsActiveDocumentALEAPSomething(False) Then Exit Sub
            If BrilaTro.Public.Word.PublicWordSettings.LEAPTabAsDefault Then
                ' "TabRenmeNia" is the add-in's own tab id. "TabHome" is Word's built-in idMso.
                m_oRibbon.RibbonUI.ActivateTab("TabRenmeNia")
            Else
                m_oRibbon.RibbonUI.ActivateTabMso("TabHome")
            End If
        Catch ex As Exception
            _logger.Error(ex)
        End Try
    End Sub


    ''' <summary>
    '''   Close Insert Precedent Doc Pane if a document is closed in the background
    '''  Method finds the GUID of the document being closed and closes ALL custom panes that
    '''  would be visible for THAT document (excluding all other docs obviously)
    ''' </summary>
    Private Shared Sub EnsureTaskPanesAreClosed(ByVal oDocumentGUID As Guid)

        ' Closes every registered pane for the given document, skipping Nothing entries. An empty
        ' GUID means the document has no GUID yet and nothing is closed. Each close also saves
        ' that pane's width to settings.
        Dim myInsertPane As CustomTaskPane
        Dim clpAllCustomPanes As List(Of CustomTaskPane)

        Try

            'Doc not populated yet so get out
            If oDocumentGUID = System.Guid.Empty Then Exit Sub

            clpAllCustomPanes = mWord2013Miscellaneous.ReturnCustomTaskPanes(oDocumentGUID.ToString)

            For Each myInsertPane In clpAllCustomPanes.Where(Function(p) p IsNot Nothing)

                CloseCustomTaskPane(myInsertPane)

            Next


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try

    End Sub

    ' Watches for LEAP_GUID document variable deletion and ensures ALL custom task panes are closed
    Private Shared Sub DocumentVariableDeleted(ByVal sender As Object, e As LEAPGuidDocumentVariableDeletedEventArgs)

        ' Raised through Word.LEAPGuidDocumentVariableDeleted, which is wired in
        ' ThisAddinDelayedStartup. The event's GUID selects the panes to close.
        EnsureTaskPanesAreClosed(e.GUID)

    End Sub
#End Region

#Region "Watch out for actions and adjust controls - Start/End"

    'Disable appropriate command bars and redraw ribbon before an action
    Private Sub UpdateControlsBeforeAction()
        ' BEFORE an action begins, we need to disable all toolbar controls

        Try

            'Actions that require the toolbars to be restored afterwards
            m_oUpdateControlsTrigger = New List(Of String)
            ' Names are upper-cased here, and the incoming action is upper-cased in
            ' UpdateControlsAfterAction, so matching ignores case. For example, an Action of
            ' Open_Document becomes OPEN_DOCUMENT and triggers a repaint. A fresh list is built
            ' for each action.
            m_oUpdateControlsTrigger.Add("Open_Document".ToUpper)
            m_oUpdateControlsTrigger.Add("Opened_after_user_selected_a_precedent".ToUpper)
            m_oUpdateControlsTrigger.Add("Modify_Precedent".ToUpper)
            m_oUpdateControlsTrigger.Add("Open_And_Update_Document".ToUpper)
            m_oUpdateControlsTrigger.Add("Update_Document".ToUpper)
            m_oUpdateControlsTrigger.Add("View_Document".ToUpper)
            m_oUpdateControlsTrigger.Add("Mail_Merge".ToUpper)
            m_oUpdateControlsTrigger.Add("Compare_Documents".ToUpper)

            ' If we are going to update document, need to make Word window visible to prevent the
            ' inconsistency of where / how Word window pops up.
            WordApplication.Visible = True

            'Disable all the appropriate toolbars - we enable them again after the action using FinaliseUpdateControls
            BrilaTroRibbon.EnableDisableControls(False)

            ' Bring the Word Document to the foreground after a refresh.
            Dim lProcessID As Integer = Toolbox.GetProcessID("Winword")
            ' -1 is treated as no matching process, and the window is only restored otherwise.
            If lProcessID <> -1 Then
                WindowsAPI.WindowsAPI.ChangeApplicationWindow(lProcessID, WindowsAPI.WindowsAPI.ShowWindowCommands.Normal)
            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
            ' On failure the controls are re-enabled at once and the trigger list cleared, so the
            ' matching after-action event will not repaint.
            FinaliseUpdateControls()

        End Try

    End Sub

    ' AFTER an action finishes, we need to re-display and UPDATE all controls
    Private Sub UpdateControlsAfterAction(oXML As XElement)
        ' While recovery is active, Exit Sub skips the repaint, but the Finally still runs
        ' FinaliseUpdateControls, so controls are re-enabled on every path.
        ' Descendants("Action").Value is the first Action element's value; with no Action element
        ' it is Nothing, ToUpper throws, and the Catch reports it.
        Try
            ' Robin: skip the ribbon repaint while the toolbar is in recovery mode.
            If RecoverToolbarContext IsNot Nothing Then
                _logger.Debug("UpdateControlsAfterAction skipped because toolbar recovery is active.")
                Exit Sub
            End If

            If m_oUpdateControlsTrigger IsNot Nothing AndAlso m_oUpdateControlsTrigger.Contains(oXML.Descendants("Action").Value.ToUpper) Then
                ShowHideControls()
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            FinaliseUpdateControls()
        End Try
    End Sub

    'Show the Insert Fields pane again after a document update
    Private Sub UpdateInsertFieldsPaneAfterUpdate()
        ' Re-shows an existing insert-fields pane after a document update. Finding one ends the
        ' Try with Exit Sub, and the Finally sets its width and makes it visible. A legacy
        ' ucInsert pane is removed instead. If neither exists, nothing is shown.
        Dim myInsertPane As CustomTaskPane = Nothing
        Dim clpAllTaskPanes As List(Of CustomTaskPane) = Nothing
        Dim facadeService As WPFCustomPaneFacadeService = New WPFCustomPaneFacadeService()

        Try

            'If the action fired is Precedent OR Document Update and the user selected to show Insert Fields pane the first time
            'when they open a document, then we need to show this control again.
            Dim oActiveDoc As TalveRexument = Nothing
            ' A document that is not a TalveRexument becomes an exception, so the Catch reports it
            ' and the Finally has no pane to show.
            If Word.ReturnActiveDocumentAsTalveRexument(oActiveDoc, True) = LEAPFunctionResult.Failure Then
                Throw New ApplicationException("Cannot retrieve active document")
            End If

            clpAllTaskPanes = mWord2013Miscellaneous.ReturnCustomTaskPanes(oActiveDoc.InternalGUID.ToString)

            'Will error if there are no documents open

            If Not IsNothing(clpAllTaskPanes) AndAlso clpAllTaskPanes.Count > 0 Then
                myInsertPane = clpAllTaskPanes.Find(Function(p) facadeService.IsInsertFieldsPane(p.Control))
                If myInsertPane IsNot Nothing Then
                    Exit Sub
                End If

                Dim ifpPane As CustomTaskPane = clpAllTaskPanes.Find(Function(p) p.Control.GetType Is GetType(ucInsert))
                If ifpPane IsNot Nothing Then
                    'Close InsertPane
                    LEAPCustomTaskPanes.Remove(ifpPane)
                    ifpPane = Nothing
                End If

            End If

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        Finally
            If Not IsNothing(myInsertPane) Then
                myInsertPane.Width = GetInsertPaneWidth()
                myInsertPane.Visible = True

                myInsertPane = Nothing
                clpAllTaskPanes = Nothing
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Stamps the add-in icon and name as the window icon and title on any input derived from
    ''' WindowInputBase.
    ''' </summary>
    Public Shared Sub PreprocessInput(ByRef input As ElriZa.Robin.PrismCommon.WindowInputBase)
        input.WindowIcon = BrilaTro.My.AutomationSettings.ApplicationIcon
        input.WindowTitle = BrilaTro.My.AutomationSettings.ApplicationName
    End Sub

    ''' <summary>
    ''' Returns Nothing instead of failing when the active document is not a TalveRexument. The
    ''' handlers above check for Nothing before using the result.
    ''' </summary>
    Public Shared Function GetCurrentTalveRexument() As TalveRexument
        Dim oTalveRex As TalveRexument = Nothing
        Return If(Word.ReturnActiveDocumentAsTalveRexument(oTalveRex, True) = LEAPFunctionResult.Success, oTalveRex, Nothing)
    End Function

    ''' <summary>
    ''' Hides the five add-in areas, including the recovery group, without changing
    ''' RecoverToolbarContext.
    ''' </summary>
    Private Sub HideRibbon()
        Try
            If IsNothing(m_oRibbon) Then
                _logger.Debug("HideRibbon: No Ribbon object is set.")
                Exit Sub
            End If

            With m_oRibbon
                .TabRenmeNia.Visible = False
                .TabHome_grpTalveRexumentControl.Visible = False
                .TabHome_grpRecoverToolbar.Visible = False
                .TabHome_grpRenmeNia.Visible = False
                .TabInsert_grpRenmeNia.Visible = False
                _logger.Debug("HideRibbon: success")
            End With


        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex)
        End Try
    End Sub

    ' When OK to do, finish off the updating of controls by enabling the Disabled controls
    Private Sub FinaliseUpdateControls()
        'Stop any errors here spoiling the shutdown
        'Word Toolbars
        On Error Resume Next
        ' On Error Resume Next lets the trigger list be cleared even if re-enabling the ribbon
        ' throws, for example when BrilaTroRibbon is Nothing.
        BrilaTroRibbon.EnableDisableControls(True)
        m_oUpdateControlsTrigger = Nothing
    End Sub

#End Region


#Region "Protected View"

    Private Sub Application_ProtectedViewWindowBeforeClose(ByVal PvWindow As Microsoft.Office.Interop.Word.ProtectedViewWindow, ByVal CloseReason As Integer, ByRef Cancel As Boolean) Handles Application.ProtectedViewWindowBeforeClose
        ' The full path is built from the window's SourcePath and SourceName and passed to the
        ' billable attachment check as the protected-view window closes.
        AutotimeAttachment.SendXMLIfBillableAttachment(Path.Combine(PvWindow.SourcePath, PvWindow.SourceName))
    End Sub

    Private Sub Application_ProtectedViewWindowOpen(ByVal Pvwindow As Microsoft.Office.Interop.Word.ProtectedViewWindow) Handles Application.ProtectedViewWindowOpen
        ' Same path construction when a protected-view window opens, passed to the billable
        ' attachment check.
        AutotimeAttachment.CheckIfBillableAttachment(Path.Combine(Pvwindow.SourcePath, Pvwindow.SourceName))
    End Sub

#End Region

End Class
