' Builds the XML messages that describe Outlook appointments, tracked emails and attachments, and
' writes some of them to disk through SaveXML. Each builder starts a root element holding the host
' process id and an action name, deep-copies it with the XElement copy constructor, and then adds
' optional nodes only when their source values are set. The two CreateCloseEmailXML overloads
' build on CreateStandardPrecedentXML or CreateLeapXML and add message ids, recipients and, for
' the PelvaVik overload, the pending callback, which is then removed. The public subs save their
' result to the automation output file or to a per-attachment folder, and they log any exception
' and show it to the user.
Imports BrilaTro.Tools
Imports BrilaTro.Tools.XML.XML
Imports System.IO
Imports ElriZa.Core.Models
Imports BrilaTro.My
Imports ElriZa.Content.Contracts
Imports ElriZa.Services.Utils
Imports System.ComponentModel

Namespace OfficeApplications.Outlook
Partial Friend Module OutlookLeapMarkup

#Region "Appointment XML"

    ''' <summary>
    ''' Writes the action as its enum description, not its name. The matter and previous-id GUIDs
    ''' are left out when they equal Guid.Empty, CallBack is left out when Nothing, and
    ''' CriticalDateId is left out when null or empty, so the receiver sees only the keys that are
    ''' set.
    ''' </summary>
    Private Function GetStandardAppointmentXML(ByVal oLEAPAppointment As LEAPAppointment, ByVal oAction As ElriZaActions) As XElement

        Dim xmlDoc As New XElement(XName.Get("LEAP_Outlook_Appointment_Data"))


        xmlDoc.Add(New XElement(XName.Get("PID"), AutomationSettings.HostApplication.Process.Id))

        xmlDoc.Add(New XElement(XName.Get("Action"), Toolbox.ReturnEnumDescription(oAction)))
        xmlDoc.Add(New XElement(XName.Get("LEAP_Code_Unique"), oLEAPAppointment.AppointmentGUID.ToString))

        ' The copy constructor makes a deep copy, so every node added from here on goes to
        ' xmlElement and the returned tree, and xmlDoc stays untouched.
        Dim xmlElement As New XElement(xmlDoc)

        If Not oLEAPAppointment.MatterGUID = Guid.Empty Then
            xmlElement.Add(New XElement(XName.Get("MatterId"), oLEAPAppointment.MatterGUID.ToString))
        End If
        If Not IsNothing(oLEAPAppointment.CallBack) Then
            ' The callback is nested as a child element. If it already belongs to another tree,
            ' LINQ to XML adds a copy instead.
            xmlElement.Add(oLEAPAppointment.CallBack)
        End If
        If Not String.IsNullOrEmpty(oLEAPAppointment.CriticalDateID) Then
            xmlElement.Add(New XElement(XName.Get("CriticalDateId"), oLEAPAppointment.CriticalDateID))
        End If

        If Not oLEAPAppointment.PreviousMatterGUID = Guid.Empty Then
            xmlElement.Add(New XElement(XName.Get("Previous_MatterId"), oLEAPAppointment.PreviousMatterGUID.ToString))
        End If
        If Not oLEAPAppointment.PreviousLEAPGUID = Guid.Empty Then
            xmlElement.Add(New XElement(XName.Get("Previous_LEAP_Code_Unique"), oLEAPAppointment.PreviousLEAPGUID.ToString))
        End If

        Return xmlElement
    End Function

    ''' <summary>
    ''' Returns the shared email/document header. MatterId is always written, even for an empty
    ''' GUID. Name is skipped only for UpdateDocumentTC. Activity timing is added only when it is
    ''' requested and DateOpened has a value, and the object's own callback is attached except for
    ''' CloseEmail.
    ''' </summary>
    Private Function CreateStandardPrecedentXML(ByVal oPelvaVik As PelvaVik, ByVal sAction As String, Optional addActivityNodes As Boolean = False) As XElement
        Dim sCodeDocument As String = oPelvaVik.DocumentGUID.ToString

        Dim xmlDoc As New XElement(XName.Get("LEAP_Data"))

        xmlDoc.Add(New XElement(XName.Get("PID"), AutomationSettings.HostApplication.Process.Id))
        xmlDoc.Add(New XElement(XName.Get("Action"), sAction))
        xmlDoc.Add(New XElement(XName.Get("Code_Document"), sCodeDocument))
        xmlDoc.Add(New XElement(XName.Get("MatterId"), oPelvaVik.MatterGUID.ToString))


        Dim xmlElement As New XElement(xmlDoc)


        ' The action arrives as a string, so it is compared with the enum's description text, the
        ' same form every builder writes into Action.
        If sAction <> Toolbox.ReturnEnumDescription(ElriZaActions.UpdateDocumentTC) Then
            Dim sSubject As String = oPelvaVik.Name
            If String.IsNullOrEmpty(sSubject) Then
                ' Reading the mail subject can throw. The error is only logged, and Name is still
                ' written, empty in that case.
                Try
                    sSubject = oPelvaVik.MailItem.Subject
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                End Try
            End If

            xmlElement.Add(New XElement(XName.Get("Name"), sSubject))
        End If


        If Not IsNothing(oPelvaVik.PrecedentPath) Then
            xmlElement.Add(New XElement(XName.Get("Current_Path"), oPelvaVik.PrecedentPath))
        End If

        ' DateOpened supplies the activity start time, so without it no timing nodes are written
        ' even when addActivityNodes is True.
        If addActivityNodes And oPelvaVik.DateOpened.HasValue Then

            Dim autoTime = oPelvaVik.AdvancedActivityProperties
            ' Without AdvancedActivityProperties, elapsed time comes from TimeEntry, the fragment
            ' offset is 0 and Sent_or_Received is added. Otherwise elapsed time comes from
            ' autoTime, TimeRecordingStaffId is added, and the fragments get the elapsed
            ' milliseconds. For example, 90.5 s gives 90 seconds (CInt rounds half to even) and an
            ' offset of 90500.
            If autoTime Is Nothing Then
                SetActivityXML(xmlElement, oPelvaVik.DateOpened.Value.LocalDateTime, Date.Now, CInt(oPelvaVik.TimeEntry.Elapsed.TotalSeconds))
                SetActiveTimeFragmentsXML(xmlElement, oPelvaVik.DateOpened.Value.LocalDateTime, oPelvaVik.ActiveTimeFragments, 0)

                xmlElement.Add(New XElement(XName.Get("Sent_or_Received"), oPelvaVik.MailBoxType))
            Else
                SetActivityXML(xmlElement, oPelvaVik.DateOpened.Value.LocalDateTime, Date.Now, CInt(autoTime.TimeElapsed.TotalSeconds))
                SetActiveTimeFragmentsXML(xmlElement, oPelvaVik.DateOpened.Value.LocalDateTime, oPelvaVik.ActiveTimeFragments, CInt(autoTime.TimeElapsed.TotalMilliseconds))
                xmlElement.Add(New XElement(XName.Get("TimeRecordingStaffId"), autoTime.TimeRecordingStaffId))
            End If

        End If

        ' Close messages leave out oPelvaVik.CallBack. CreateCloseEmailXML adds the callback from
        ' Outlook.GetCallBack itself.
        If sAction <> Toolbox.ReturnEnumDescription(ElriZaActions.CloseEmail) Then

            If Not IsNothing(oPelvaVik.CallBack) Then
                xmlElement.Add(oPelvaVik.CallBack)
            End If
        End If

        Return xmlElement
    End Function

    ''' <summary>
    ''' This is the PelvaVikInfo counterpart of CreateStandardPrecedentXML. Name always goes in the
    ''' header, with no subject fallback. No Current_Path or callback is added, and activity nodes
    ''' always use TimeElapsed with a fragment offset of 0 plus Sent_or_Received.
    ''' </summary>
    Private Function CreateLeapXML(pelvaVikInfo As PelvaVikInfo, ByVal sAction As String, Optional addActivityNodes As Boolean = False) As XElement
        Dim sCodeDocument As String = pelvaVikInfo.DocumentGUID.ToString

        Dim xmlDoc As New XElement(XName.Get("LEAP_Data"))

        xmlDoc.Add(New XElement(XName.Get("PID"), AutomationSettings.HostApplication.Process.Id))
        xmlDoc.Add(New XElement(XName.Get("Action"), sAction))
        xmlDoc.Add(New XElement(XName.Get("Code_Document"), sCodeDocument))
        xmlDoc.Add(New XElement(XName.Get("MatterId"), pelvaVikInfo.MatterGuid.ToString))
        xmlDoc.Add(New XElement(XName.Get("Name"), pelvaVikInfo.Name))

        Dim xmlElement As New XElement(xmlDoc)

        If addActivityNodes And pelvaVikInfo.DateOpened.HasValue Then

            SetActivityXML(xmlElement, pelvaVikInfo.DateOpened.Value.LocalDateTime, Date.Now, CInt(pelvaVikInfo.TimeElapsed.TotalSeconds))
            SetActiveTimeFragmentsXML(xmlElement, pelvaVikInfo.DateOpened.Value.LocalDateTime, pelvaVikInfo.ActiveTimeFragments, 0)
            xmlElement.Add(New XElement(XName.Get("Sent_or_Received"), pelvaVikInfo.MailboxType))
        End If

        Return xmlElement
    End Function

    ''' <summary>
    ''' The pending callback is looked up by the document GUID string. XML is built only when a
    ''' callback exists or AutoTime is enabled, so otherwise, or after a caught exception, the
    ''' result is Nothing. The callback is removed after use, so a second call for the same document
    ''' finds none.
    ''' </summary>
    Private Function CreateCloseEmailXML(ByVal oPelvaVik As PelvaVik, Optional ByVal addActivityNodes As Boolean = True) As XElement

        Dim xDoc As XElement = Nothing



        Try

            Dim sCodeDocument As String = oPelvaVik.DocumentGUID.ToString
            Dim oOutlookRecipients As New OutlookRecipientsInfo(oPelvaVik)
            Dim sOriginDocumentGUID As String
            ' An unset origin is sent as an empty OriginDocumentGuid element, not as a GUID
            ' string.
            sOriginDocumentGUID = If(oPelvaVik.OriginDocumentGUID <> Guid.Empty, oPelvaVik.OriginDocumentGUID.ToString, "")


            ' This is fetched before the check because its presence is one of the two conditions
            ' for building the message.
            Dim data = Outlook.GetCallBack(sCodeDocument)
            'only proceed to create xml if tc related
            If Not IsNothing(data) Or AutomationSettings.AutoTimeEnabled Then

                xDoc = CreateStandardPrecedentXML(oPelvaVik, Toolbox.ReturnEnumDescription(ElriZaActions.CloseEmail), addActivityNodes)

                xDoc.Add(New XElement("Billable", oPelvaVik.IsBillable.ToString))
                ' This overload always sends 2, while the PelvaVikInfo overload sends the
                ' AutoTimeActionType value it is given.
                xDoc.Add(New XElement("ActionType", 2))
                xDoc.Add(New XElement("OriginDocumentGuid", sOriginDocumentGUID))

                xDoc.Add(New XElement("ConversationId", GetConversationId(oPelvaVik)))
                xDoc.Add(New XElement("InternetMessageId", oPelvaVik.InternetMessageId))
                xDoc.Add(New XElement("ParentInternetMessageId", oPelvaVik.ParentInternetMessageId))

                xDoc.Add(New XElement("E_Mail_Address_To", oOutlookRecipients.ToEmails))
                xDoc.Add(New XElement("E_Mail_Address_To_Name", oOutlookRecipients.ToNames))
                xDoc.Add(New XElement("E_Mail_Address_CC", oOutlookRecipients.CCEmails))
                xDoc.Add(New XElement("E_Mail_Address_CC_Name", oOutlookRecipients.CCNames))
                xDoc.Add(New XElement("E_Mail_Address_Sender", oOutlookRecipients.SenderEmail))
                xDoc.Add(New XElement("E_Mail_Address_Sender_Name", oOutlookRecipients.SenderName))
                ' When only AutoTime caused the build, data is Nothing, and LINQ to XML ignores
                ' Nothing content, so no callback node appears.
                xDoc.Add(data)

                If oPelvaVik.EmailDateTime.HasValue Then
                    ' The value is converted to UTC first, because the "u" pattern (yyyy-MM-dd
                    ' HH:mm:ssZ) appends Z without converting.
                    xDoc.Add(New XElement(XName.Get("EmailDateTime"), oPelvaVik.EmailDateTime.Value.ToUniversalTime.ToString("u")))
                End If

                '' remove the call back in the case there was cancel in WPMS and the user wants to try again
                Outlook.RemoveCallBack(sCodeDocument)
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)

        End Try

        Return xDoc
    End Function

    ''' <summary>
    ''' Gated on TimeTrackingEnabled instead of a stored callback, and it always requests activity
    ''' nodes. Unlike the PelvaVik overload, it adds no OriginDocumentGuid or callback, removes
    ''' nothing, and returns Nothing when tracking is off or an exception is caught.
    ''' </summary>
    Private Function CreateCloseEmailXML(pelvaVikInfo As PelvaVikInfo, Optional ByVal actionType As AutoTimeActionType = AutoTimeActionType.View) As XElement

        Dim xDoc As XElement = Nothing

        Try

            Dim sCodeDocument As String = pelvaVikInfo.DocumentGUID.ToString

            If AutomationSettings.TimeTrackingEnabled Then

                xDoc = CreateLeapXML(pelvaVikInfo, Toolbox.ReturnEnumDescription(ElriZaActions.CloseEmail), True)
                xDoc.Add(New XElement("Billable", pelvaVikInfo.IsBillable.ToString))
                ' Writes the enum's integer value, so the default View is sent as its number, not
                ' its name.
                xDoc.Add(New XElement("ActionType", CInt(actionType)))
                xDoc.Add(New XElement("ConversationId", pelvaVikInfo.ConversationId))
                xDoc.Add(New XElement("InternetMessageId", pelvaVikInfo.InternetMessageId))
                xDoc.Add(New XElement("ParentInternetMessageId", pelvaVikInfo.ParentInternetMessageId))
                xDoc.Add(New XElement("E_Mail_Address_To", pelvaVikInfo.ToEmails))
                xDoc.Add(New XElement("E_Mail_Address_To_Name", pelvaVikInfo.ToNames))
                xDoc.Add(New XElement("E_Mail_Address_CC", pelvaVikInfo.CCEmails))
                xDoc.Add(New XElement("E_Mail_Address_CC_Name", pelvaVikInfo.CCNames))
                xDoc.Add(New XElement("E_Mail_Address_Sender", pelvaVikInfo.SenderEmail))
                xDoc.Add(New XElement("E_Mail_Address_Sender_Name", pelvaVikInfo.SenderName))

                If pelvaVikInfo.EmailDateTime.HasValue Then
                    xDoc.Add(New XElement(XName.Get("EmailDateTime"), pelvaVikInfo.EmailDateTime.Value.ToUniversalTime.ToString("u")))
                End If
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return xDoc
    End Function

#End Region

    ''' <summary>
    ''' Sends a CheckNewFields message without timing nodes. It carries one Field_Name element per
    ''' missing field, in list order, with duplicates kept.
    ''' </summary>
    Public Sub WriteCheckNewFieldsXML(ByVal oMissingFields As List(Of String), ByVal oPelvaVik As PelvaVik)
        Dim xmlElement As XElement
        Try
            xmlElement = CreateStandardPrecedentXML(oPelvaVik, Toolbox.ReturnEnumDescription(ElriZaActions.CheckNewFields), False)
            For Each oField As String In oMissingFields
                Dim sString As String = ""
                For Each c As Char In oField
                    ' Keeps only printable ASCII, codes 32 to 126. For example, "Client" & Tab &
                    ' "Name" becomes "ClientName", and "Café" becomes "Caf". A field made only of
                    ' other characters still produces an empty Field_Name element.
                    If AscW(c) >= 32 And AscW(c) <= 126 Then
                        sString &= c
                    End If
                Next
                xmlElement.Add(New XElement(XName.Get("Field_Name"), sString))
            Next

            SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, xmlElement)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        End Try
        xmlElement = Nothing

    End Sub

    Public Sub SendLEAPAttachmentsXML(ByVal oAttachment As LEAPAttachment, ByVal documentName As String, ByVal sMatterFileNumber As String, ByVal sMatterGUID As String, folderId As String, isBillable As Boolean)
        Dim oDI As DirectoryInfo
        Try


            ' The folder is chosen once, and the loop below changes only the file name, never the
            ' directory.
            oDI = DirectoryPaths.DetermineUniqueFolderIndex(DirectoryPaths.EmailProfile)

            Dim sFileName As String
            Dim sFileExtension As String
            Dim sFileNamePath As String

            Do

                If Not IsNothing(oAttachment.RedemptionAttachmentItem) Then
                    ' The Redemption item's file name takes priority over AttachmentName whenever
                    ' that item is present, here and in every branch below.
                    sFileName = FileSystem.RemoveInvalidCharsFromFilename(oAttachment.RedemptionAttachmentItem.FileName, "_"c)
                Else
                    sFileName = FileSystem.RemoveInvalidCharsFromFilename(oAttachment.AttachmentName, "_"c)
                End If

                ' The extension is kept so that it can be re-appended after a rename, which means
                ' the dialog edits only the base name.
                sFileExtension = Path.GetExtension(sFileName)

                sFileNamePath = oDI.FullName & "\" & sFileName


                ' These are the Windows limits of 248 characters for a directory and 260 for a
                ' full path. For example, a 200-character folder plus "\" plus a 60-character name
                ' gives 261, which triggers the rename prompt.
                If oDI.FullName.Length >= 248 Or sFileNamePath.Length >= 260 Then
                    Using GetNewName As New fRenameAttachment


                        GetNewName.HeaderText = "Rename Attachment: Filename Too Long"
                        If Not IsNothing(oAttachment.RedemptionAttachmentItem) Then
                            GetNewName.CurrentName = Path.GetFileNameWithoutExtension(oAttachment.RedemptionAttachmentItem.FileName)
                        Else
                            GetNewName.CurrentName = Path.GetFileNameWithoutExtension(oAttachment.AttachmentName)
                        End If


                        ' Cancelling leaves the sub before anything is saved or written, and
                        ' Finally still runs.
                        If GetNewName.ShowDialog <> Windows.Forms.DialogResult.OK Then
                            Exit Sub
                        Else
                            If Not IsNothing(oAttachment.RedemptionAttachmentItem) Then
                                ' Both names are updated so that the next pass of the loop
                                ' rebuilds sFileNamePath from the new name and checks it again.
                                oAttachment.RedemptionAttachmentItem.FileName = GetNewName.NewName & sFileExtension
                                oAttachment.AttachmentName = oAttachment.RedemptionAttachmentItem.FileName
                            Else
                                oAttachment.AttachmentName = GetNewName.NewName & sFileExtension
                            End If

                        End If

                    End Using

                End If

            Loop Until oDI.FullName.Length < 248 And sFileNamePath.Length < 260

            Dim oFI As New FileInfo(sFileNamePath)

            ' The file is saved with the same source as the name: the Redemption item when
            ' present, otherwise ActualAttachment.
            If Not IsNothing(oAttachment.RedemptionAttachmentItem) Then
                oAttachment.RedemptionAttachmentItem.SaveAsFile(oFI.FullName)
            Else
                oAttachment.ActualAttachment.SaveAsFile(oFI.FullName)
            End If


            Dim xmlElement As New XElement(XName.Get("LEAP_Outlook_E_mail_Data"))

            xmlElement.Add(New XElement(XName.Get("PID"), AutomationSettings.HostApplication.Process.Id))
            xmlElement.Add(New XElement(XName.Get("Action"), Toolbox.ReturnEnumDescription(ElriZaActions.AddFile)))
            xmlElement.Add(New XElement(XName.Get("MatterId"), sMatterGUID))
            xmlElement.Add(New XElement(XName.Get("FolderId"), folderId))

            xmlElement.Add(New XElement(XName.Get("Matter_File_Number"), sMatterFileNumber))
            xmlElement.Add(New XElement(XName.Get("Name"), documentName))
            xmlElement.Add(New XElement(XName.Get("Path"), oFI.FullName))
            ' A Boolean passed as XElement content is written by XmlConvert as "true" or "false".
            ' The close-email messages use ToString and write "True" or "False".
            xmlElement.Add(New XElement(XName.Get("Billable"), isBillable))


            Dim oElement As New XElement(xmlElement)

            ' The descriptor is written as XML.xml in the same unique folder as the saved
            ' attachment, so the two stay paired.
            SaveXML(CombinePath(oDI.FullName, "XML.xml"), oElement)

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            oDI = Nothing

        End Try

    End Sub

#Region "Appointment"

    ''' <summary>
    ''' Echoes identifying values from the front-end request into an AppointmentNotFound reply. The
    ''' request's AppointmentId becomes LEAP_Code_Unique, and a missing source element gives an
    ''' empty element, because the axis Value is then Nothing.
    ''' </summary>
    Public Sub WriteAppointmentNotFoundXML(ByVal oFrontEndXML As XElement)
        '<LEAP_Outlook_Appointment_Data>
        '      <PID>18312</PID>
        '      <Action>AppointmentNotFound</Action>
        '      <Appointment_Calendar_GUID>{6a35c794-999a-4fdc-b461-1c236ad15609}</Appointment_Calendar_GUID>
        '      <MatterId>6661e954-ee16-4182-9a39-f106b2c08b2f</MatterId>
        '      <CallBack>
        '        <Change_Start_Time>
        '          <End_Date_Time>1900-01-01T00:00:00Z<End_Date_Time>
        '        </Change_Start_Time>
        '      </CallBack>
        '      <LEAP_Code_Unique>{FE5A64B8-BBBE-4956-8DF1-D9E1881D8900}</LEAP_Code_Unique>
        '      <Description_Scale_Statutes />
        '      <Start_Date_Time>1902-01-01T00:32:00Z</Start_Date_Time>
        '      <End_Date_Time>1902-01-01T01:31:00Z</End_Date_Time>
        '      <Appointment_Master_GUID>{6a35c794-999a-4fdc-b461-1c236ad15609}</Appointment_Master_GUID>
        '      <Appointment_Outlook_GUID>000000004110A7ECEA62F84395DDCD9605C2344A010037E5D158A813C641BA13D6B5A321CF51</Appointment_Outlook_GUID>
        '    </LEAP_Outlook_Appointment_Data>

        Dim xmlElement As New XElement(XName.Get("LEAP_Outlook_Appointment_Data"))

        xmlElement.Add(New XElement(XName.Get("PID"), AutomationSettings.HostApplication.Process.Id))
        xmlElement.Add(New XElement(XName.Get("Action"), Toolbox.ReturnEnumDescription(ElriZaActions.AppointmentNotFound)))

        Dim actualXML As New XElement(xmlElement)
        Try
            actualXML.Add(New XElement(XName.Get("Appointment_Calendar_GUID"), oFrontEndXML.<Appointment_Calendar_GUID>.Value))
            actualXML.Add(New XElement(XName.Get("Appointment_Outlook_GUID"), oFrontEndXML.<Appointment_Outlook_GUID>.Value))
            actualXML.Add(New XElement(XName.Get("MatterId"), oFrontEndXML.<MatterId>.Value))
            ' All CallBack children are copied, not just the first one. The check only avoids
            ' adding anything when there are none.
            If Not IsNothing(oFrontEndXML.Elements(XName.Get("CallBack")).FirstOrDefault) Then
                actualXML.Add(oFrontEndXML.Elements(XName.Get("CallBack")))
            End If
            actualXML.Add(New XElement(XName.Get("LEAP_Code_Unique"), oFrontEndXML.<AppointmentId>.Value))

            SaveXML(FilePaths.AutomationOutputFileNamePath.FullName, actualXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
        Finally
            actualXML = Nothing
        End Try

    End Sub

#End Region

End Module
End Namespace
