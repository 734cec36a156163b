''' <summary>
''' Defines exception types whose messages come from resources, a description attribute, and
''' wrappers over XML-backed records. A card validates its id, loads its card XML and builds one
''' person per record id found in a separate person list. A critical date reads its values from a
''' matter's XML and mirrors itself as an all-day Outlook item. Its SchroniseWithOutlook call is
''' what sets the entry id that ToSyncXML writes out, so calling ToSyncXML first yields an empty
''' entry. A case-insensitive string comparer is also declared.
''' </summary>
Friend Class BrilaTroFileMissingFromConvertedData
    Inherits System.ApplicationException

    Public Sub New()
        MyBase.New(My.Resources.ExceptionMessageFileNotInConvertedData)
    End Sub

    Public Sub New(ByVal InnerException As Exception)
        MyBase.New(My.Resources.ExceptionMessageFileNotInConvertedData, InnerException)
    End Sub

End Class

Friend Class BrilaTroNotSubscribedToMatterException
    Inherits System.ApplicationException

    ''' <summary>
    ''' The resource message is filled with the matter's file number, looked up from the GUID, and
    ''' the application name, so the text names the matter rather than its GUID.
    ''' </summary>
    Public Sub New(ByVal MatterGUID As Guid)
        MyBase.New(String.Format(My.Resources.ExceptionMessageNotSubscribedToMatter, My.Matters.MatterInformation.GetMatterFileNumber(MatterGUID), My.AutomationSettings.ApplicationName))
    End Sub

    Public Sub New(ByVal MatterGUID As Guid, ByVal InnerException As Exception)
        MyBase.New(String.Format(My.Resources.ExceptionMessageNotSubscribedToMatter, My.Matters.MatterInformation.GetMatterFileNumber(MatterGUID), My.AutomationSettings.ApplicationName), InnerException)
    End Sub

End Class

Friend NotInheritable Class DescriptionAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Held as Object and turned back into a String by the Description property.
    ''' </summary>
    Private m_sDescription As Object

    Public Sub New(ByVal Description As String)
        m_sDescription = Description
    End Sub

    Public ReadOnly Property Description As String
        Get
            Return CStr(m_sDescription)
        End Get
    End Property

End Class

Public Class BrilaTroException
    Inherits System.ApplicationException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class

Friend Class BrilaTroInvalidArgumentException
    Inherits System.ApplicationException

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
        MyBase.New(Message, InnerException)
    End Sub

End Class

Friend Class LEAPCard

    Public Const sCardXMLError As String = "Unable to load the Card XML file"

    Private m_oCardGUID As Guid
    Private m_sCardLocalId As String
    Private m_oPersons As New List(Of LEAPPerson)

    Public ReadOnly Property CardId As Guid
        Get
            Return m_oCardGUID
        End Get
    End Property

    Private Property CardXML As XElement

    Public ReadOnly Property Description As String
        Get
            Return CardXML.<Description>.Value
        End Get
    End Property

    Public ReadOnly Property EmailAddresses As List(Of String)
        Get
            Return CardPersonCommon.ExtractEmailAddressFromCardsPersons(CardXML.<WebAddresses>.Elements())
        End Get
    End Property

    Public ReadOnly Property Persons As List(Of LEAPPerson)
        Get
            Return m_oPersons
        End Get
    End Property

    Public Sub New(ByVal oRecordId As Guid)
        ' The empty GUID is rejected before it is used to build the card and person-list file
        ' paths.
        If oRecordId = Guid.Empty Then
            Throw New BrilaTroInvalidArgumentException("The Card Record Id can not be empty")
        End If

        m_oCardGUID = oRecordId

        ' A failed load of the card file stops construction, so ProcessPersons never runs without
        ' CardXML in place.
        If Tools.XML.XML.LoadXMLFile(CardXML, My.FilePaths.FilePaths.CardXML(CardId.ToString).FullName, False, 5, True) <> LEAPFunctionResult.Success Then
            Throw New BrilaTroException(sCardXMLError)
        End If

        ProcessPersons()
    End Sub

    ''' <summary>
    ''' Fills Persons from the card's person-list file, creating one LEAPPerson for each element
    ''' that has a RecordId.
    ''' </summary>
    Private Sub ProcessPersons()
        Dim oPersonListXML As XElement = Nothing

        Try
            If Tools.XML.XML.LoadXMLFile(oPersonListXML, My.FilePaths.FilePaths.PersonListXML(CardId.ToString).FullName, False, 5, True) <> LEAPFunctionResult.Success Then
                ' A person list that fails to load is not an error, and the card simply keeps an
                ' empty Persons list.
                Exit Sub
            End If

            For Each oPerson As XElement In oPersonListXML.Elements()
                Dim sRecordId As String = oPerson.<RecordId>.Value
                ' Elements with a missing or empty RecordId are skipped rather than converted to a
                ' GUID.
                If Not String.IsNullOrEmpty(sRecordId) Then
                    m_oPersons.Add(New LEAPPerson(sRecordId.ToGUID()))
                End If
            Next

        Catch ex As Exception
            ' Any other failure, including a bad GUID or a failing LEAPPerson constructor, is
            ' rewrapped so callers only see BrilaTroException.
            Throw New BrilaTroException(ex.Message, ex)
        End Try
    End Sub

End Class

Friend Class LEAPCaseInsensitiveEqualityComparer
    Implements IEqualityComparer(Of String)

    Public Overloads Function Equals(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
        Return String.Equals(x, y, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Overloads Function GetHashCode(ByVal obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
        ' Every string gets the same hash, which agrees with the case-insensitive Equals because
        ' strings differing only in case must hash alike, and leaves all matching to Equals.
        Return 0
    End Function

End Class

Friend Class LEAPCriticalDate

    Private m_sOutlookEntryId As String
    Private m_oParentMatter As LEAPMatter

    Public ReadOnly Property [Date] As Date
        Get
            Dim dDate As Date = Date.MinValue
            If Not String.IsNullOrEmpty(CriticalDateXML.<Value>.Value) Then
                ' Only the calendar day is kept, so "2/3/2020 14:00" becomes midnight of that day;
                ' an empty Value leaves Date.MinValue.
                dDate = CDate(CriticalDateXML.<Value>.Value).Date
            End If
            Return dDate
        End Get
    End Property

    Public ReadOnly Property Id As String
        Get
            Return CriticalDateXML.<CriticalDateId>.Value
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Dim sName As String = Nothing
            ' DisplayName takes precedence over Name, and the result is Nothing when neither
            ' element exists.
            If CriticalDateXML.<DisplayName>.Any() Then
                sName = CriticalDateXML.<DisplayName>.Value
            ElseIf CriticalDateXML.<Name>.Any() Then
                sName = CriticalDateXML.<Name>.Value
            End If
            Return sName
        End Get
    End Property

    Public ReadOnly Property OutlookEntryId As String
        Get
            Return m_sOutlookEntryId
        End Get
    End Property

    Private Property CriticalDateXML As XElement

    Public Sub New(ByVal oParentMatter As LEAPMatter, ByVal oCriticalDateXML As XElement)
        m_oParentMatter = oParentMatter
        CriticalDateXML = oCriticalDateXML
    End Sub

    ''' <summary>
    ''' Brings the Outlook item in line with this date, reusing the item recorded in the sync file
    ''' when one is found, and records the saved item's EntryId.
    ''' </summary>
    Public Sub SchroniseWithOutlook(ByVal oMatterXMLFromSyncFile As XElement)
        Dim oAppointment As Object = Nothing
        Dim oSyncRecord As XElement = Nothing
        Dim sEntryId As String = String.Empty

        Try
            If Not IsNothing(oMatterXMLFromSyncFile) Then
                ' Sync records are matched on their CriticalDateId attribute, and the element text
                ' is the entry id, the same shape ToSyncXML produces.
                oSyncRecord = oMatterXMLFromSyncFile.Elements().Where(Function(oRecord As XElement) oRecord.@CriticalDateId = Id).FirstOrDefault()
                If Not IsNothing(oSyncRecord) Then
                    sEntryId = oSyncRecord.Value
                End If
            End If

            If String.IsNullOrEmpty(sEntryId) Then
                ' A Date compared with Nothing means Date.MinValue, so a date with no value and no
                ' earlier sync record has nothing to create or delete.
                If [Date] = Nothing Then
                    Exit Sub
                End If
            End If

            If Not String.IsNullOrEmpty(sEntryId) Then
                oAppointment = OfficeApplications.Outlook.Outlook.GetItemFromId(sEntryId, False)
            End If

            If IsNothing(oAppointment) Then
                oAppointment = OfficeApplications.Outlook.Outlook.OutlookApplication.CreateItem(1)
            End If

            ' A date that has been cleared removes the item, so an item synced earlier does not
            ' linger.
            If [Date] = Nothing Then
                oAppointment.Delete()
                Exit Sub
            End If

            With oAppointment
                .Subject = String.Format("Matter {0}: {1}", m_oParentMatter.FileNumber, Name)
                .Start = [Date]
                .AllDayEvent = True
                ' Now includes the time of day, so a date of today at 00:00 compared with 09:30
                ' gives False and only future dates get a reminder.
                .ReminderSet = [Date] >= Now
                .Save()
                m_sOutlookEntryId = CStr(.EntryId)
            End With

        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        Finally
            ' The item is released in Finally so the object is freed whether saving succeeds or
            ' throws.
            If Not IsNothing(oAppointment) Then
                ElriZa.Services.Utils.ComObjects.FinalRelease(oAppointment)
            End If
            oAppointment = Nothing
        End Try
    End Sub

    Public Function ToSyncXML() As XElement
        ' OutlookEntryId stays Nothing until SchroniseWithOutlook has saved an item.
        Return New XElement(<Date CriticalDateId=<%= Id %>><%= OutlookEntryId %></Date>)
    End Function

End Class
