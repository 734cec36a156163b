''' <summary>
''' Represents one person record backed by that person's XML file, whose path comes from the record
''' id. The constructor rejects an empty id, requests a subscription when no file exists yet, and
''' then loads the file, throwing if either step fails. The read-only properties read their values
''' from the loaded XML on each access.
''' </summary>
Friend Class LEAPPerson

    Private m_oPersonGUID As Guid

    Public ReadOnly Property Description As String
        Get
            ' Missing elements format as empty text and Trim strips only the ends, so FirstName
            ' "Ann" plus LastName "Lee" gives "Ann Lee", while a missing FirstName leaves "Mr
            ' Lee" with a doubled inner space.
            Return String.Format("{0} {1} {2} {3}", PersonXML.<Salutation>.Value, _
                                 PersonXML.<FirstName>.Value, _
                                 PersonXML.<LastName>.Value, _
                                 PersonXML.<NameSuffix>.Value).Trim
        End Get
    End Property

    Public ReadOnly Property EmailAddresses As List(Of String)
        Get
            Return CardPersonCommon.ExtractEmailAddressFromCardsPersons(PersonXML.Elements("WebAddresses").Elements())
        End Get
    End Property

    Public ReadOnly Property PersonId As Guid
        Get
            Return m_oPersonGUID
        End Get
    End Property

    Public Property PersonXML As XElement

    ''' <summary>
    ''' Create an instance of LEAPPerson class
    ''' </summary>
    ''' <param name="oRecordId">Person's Id</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal oRecordId As Guid)

        If oRecordId = Guid.Empty Then
            Throw New BrilaTroInvalidArgumentException("The Person Record Id can not be empty")
        End If

        m_oPersonGUID = oRecordId

        ' The file check happens before loading, so a failed subscription throws without any load
        ' attempt.
        If Not My.FilePaths.FilePaths.PersonXML(PersonId).Exists Then
            Me.Subscribe()
        End If

        If Tools.XML.XML.LoadXMLFile(Me.PersonXML, My.FilePaths.FilePaths.PersonXML(PersonId).FullName, False, 5, True) <> LEAPFunctionResult.Success Then
            Throw New BrilaTroException("Unable to load the Person XML file")
        End If
    End Sub

    ''' <summary>
    ''' Subcribe to LEAP Person
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Subscribe()
        Dim oRequest As New LEAPRequest
        If oRequest.SubscribePerson(m_oPersonGUID) <> LEAPFunctionResult.Success Then
            Throw New BrilaTroException("Unable to subscribe to the Person")
        End If
    End Sub


End Class
