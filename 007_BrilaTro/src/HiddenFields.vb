''' <summary>
''' A singleton class which holds a static list of hidden Field Ids.  This was
''' refactored into a separate class as it was also being loaded in LeapCoreComponents,
''' and that code should just be calling into a singleton in ElriZa Components.
''' </summary>
Public Class HiddenFields

#Region "Methods"
#Region "Constructors"
    Private Sub New()
        'No Code.  Just overrides the constructor making it private to preserve from outside instatiation
        ' Instancing should be done from Instance
    End Sub
#End Region

    ''' <summary>
    ''' Loads only the Server element whose Country attribute, upper-cased, equals the configured
    ''' server location. Every Server element needs a Country attribute, and more than one match
    ''' makes SingleOrDefault throw.
    ''' </summary>
    Private Sub LoadHiddenFields()
        Dim oFieldsXElement As XElement = Nothing
        If Tools.XML.XML.LoadXMLFile(oFieldsXElement, My.FilePaths.FilePaths.HiddenFields.FullName, False, 5, True) = LEAPFunctionResult.Success Then
            If Not oFieldsXElement Is Nothing Then
                Dim oServerXElement As XElement = (From server As XElement In oFieldsXElement.Descendants("Server") _
                                                   Where server.Attribute("Country").Value.ToUpper = My.AutomationSettings.LEAPServerLocation.ToString).SingleOrDefault
                If Not oServerXElement Is Nothing Then
                    _listHiddenFields = (From field In oServerXElement.Descendants("Field").Elements("FieldId") Select field.Value).ToList
                    ' Loaded is set only when a matching server is found. A missing file or region
                    ' leaves the list empty, and the load is tried again on every IsHidden call.
                    _loaded = True
                End If
            End If

        End If
    End Sub
#End Region

#Region "Public Shared Properties"
    Public Shared ReadOnly Property Instance() As HiddenFields
        Get
            ' VB runs a Static local's initializer once, guarded against concurrent first calls.
            Static oInstance As HiddenFields = New HiddenFields()
            Return oInstance
        End Get
    End Property
#End Region

#Region "Public Properties"

    Private _listHiddenFields As List(Of String) = New List(Of String)
    Private _loaded As Boolean = False

    Public Function IsHidden(ByVal fieldId As String) As Boolean
        If Not _loaded Then LoadHiddenFields()
        ' The match is case-sensitive.
        If _listHiddenFields.Contains(fieldId) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function IsVisible(ByVal fieldId As String) As Boolean
        Return Not IsHidden(fieldId)
    End Function

#End Region

End Class
