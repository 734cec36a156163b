Imports ElriZa.Services.Logging
Imports ElriZa.Services.SuperDiary
Imports Microsoft.Office.Interop

''' <summary>
''' This class get MAPI custom property from mail, contact and appointment
''' </summary>
''' <remarks></remarks>
Public Class LEAPMAPIPropertyAccessor
    Implements IDisposable

    Private _Namespace As String
    Private _OutlookPA As Object
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("LEAPMAPIPropertyAccessor")
    Private _openExtensionProperties As LeapTodoOpenExtensionModelProperties = Nothing


    Private Property [Namespace]() As String
        Get
            Return _Namespace
        End Get
        Set(value As String)
            _Namespace = value
        End Set
    End Property

    Private Property OutlookPA() As Object
        Get
            Return _OutlookPA
        End Get
        Set(value As Object)
            _OutlookPA = value
        End Set
    End Property

    ''' <summary>
    ''' Generate an instance of LEAPMAPIPropertyAccessor class
    ''' </summary>
    ''' <param name="sNamespace">Namespace used to get property</param>
    ''' <param name="oPropertyAccessor">Outlook PropertyAccessor object</param>
    ''' <remarks></remarks>
    Public Sub New(sNamespace As String, oPropertyAccessor As Outlook.PropertyAccessor)
        ' Both arguments are required, because every property name is built from the namespace and
        ' every call goes through the accessor.
        If String.IsNullOrEmpty(sNamespace) Then
            Throw New BrilaTroInvalidArgumentException("The namespace can not be empty")
        End If

        If IsNothing(oPropertyAccessor) Then
            Throw New BrilaTroInvalidArgumentException("The Property Accessor can not be empty")
        End If

        [Namespace] = sNamespace
        OutlookPA = oPropertyAccessor

    End Sub

    ''' <summary>
    ''' Loaded on the first call and cached, so later calls return the same object even if the
    ''' item's properties have changed since.
    ''' </summary>
    Public Function GetPropertyExtensions() As LeapTodoOpenExtensionModelProperties
        If _openExtensionProperties Is Nothing Then
            _openExtensionProperties = OutlookOpenExtensions.GetLeapPropertyAccessorOpenExtensions(CType(OutlookPA, Outlook.PropertyAccessor))
        End If

        Return _openExtensionProperties
    End Function

    ''' <summary>
    ''' Construct property name by adding Namespace to Property name
    ''' </summary>
    ''' <param name="sName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConstructPropertyName(sName As String) As String
        ' For example, namespace "ns" and name "My Prop" give "ns/MyProp".
        Return MakeURLFormat([Namespace]) & EscapePropertyName(sName)
    End Function

    ''' <summary>
    ''' Delete Property from mail, appointment, contact
    ''' </summary>
    ''' <param name="sPropertyName">Property name need to set value</param>
    ''' <remarks></remarks>
    Public Sub DeleteProperty(sPropertyName As String)

        ' Every failure is ignored, including deleting a property that does not exist.
        On Error Resume Next

        OutlookPA.DeleteProperty(ConstructPropertyName(sPropertyName))

    End Sub

    ''' <summary>
    ''' Convert property name to special string to avoid invalid name
    ''' </summary>
    ''' <param name="sPropertyName">Property name need to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function EscapePropertyName(sPropertyName As String) As String
        ' Spaces are removed, not encoded, so "A B" and "AB" map to the same property. "%" is
        ' escaped before the others so that the "%22" and "%27" added later are not escaped again.
        ' For example, 50%"x becomes 50%25%22x.
        sPropertyName = Replace(sPropertyName, " ", "")
        sPropertyName = Replace(sPropertyName, "%", "%25")
        sPropertyName = Replace(sPropertyName, Chr(34), "%22")
        sPropertyName = Replace(sPropertyName, "'", "%27")

        Return sPropertyName
    End Function

    ''' <summary>
    ''' Get custom property value from mail, appointment, contact
    ''' </summary>
    ''' <param name="sPropertyName">Custom property name</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCustomPropertyValue(sPropertyName As String) As String
        Dim sReturn = String.Empty
        Try
            ' A missing or unreadable property gives an empty string. The error is logged only at
            ' debug level.
            sReturn = OutlookPA.GetProperty(ConstructPropertyName(sPropertyName))

        Catch ex As Exception
            _logger.Debug(ex)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Make Property format to namespace according to Outlook specification
    ''' </summary>
    ''' <param name="sURL">Namespace need to process</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeURLFormat(sURL As String) As String
        ' A slash is added only when the namespace does not already end with one, so "ns" and
        ' "ns/" build the same names.
        Return sURL & IIf(sURL.EndsWith("/"), "", "/")
    End Function

    ''' <summary>
    ''' Check if property exists in Item (mail, appointment, contact)
    ''' </summary>
    ''' <param name="sPropertyName">Property name need to check</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PropertyExists(sPropertyName As String) As Boolean
        Dim bReturn = False

        Try
            If String.IsNullOrEmpty(sPropertyName) Then Exit Try
            ' True only when the read succeeds and returns something. An empty name or any error
            ' gives False.
            bReturn = Not IsNothing(OutlookPA.GetProperty(ConstructPropertyName(sPropertyName)))

        Catch ex As Exception
            _logger.Debug(ex)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Set value for property name in Item
    ''' </summary>
    ''' <param name="sPropertyName">Property name need to set value</param>
    ''' <param name="sPropertyValue">Property value</param>
    ''' <remarks></remarks>
    Public Sub SetValue(sPropertyName As String, sPropertyValue As String)
        Try
            ' Nothing is turned into "" so that SetProperty always receives a string. Any failure
            ' is rethrown as BrilaTroException.
            If String.IsNullOrEmpty(sPropertyValue) Then
                sPropertyValue = ""
            End If
            OutlookPA.SetProperty(ConstructPropertyName(sPropertyName), sPropertyValue)
        Catch ex As Exception
            Throw New BrilaTroException(ex.Message, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Get standard property from mail, appointment, contact
    ''' </summary>
    ''' <param name="sPropertyName">Property name need to get value</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStandardProperty(sPropertyName As String) As String
        Dim sReturn = String.Empty

        Try
            ' The name is used exactly as given, with no namespace or escaping, so callers must
            ' pass a full property name.
            sReturn = OutlookPA.GetProperty(sPropertyName)
        Catch ex As Exception
            _logger.Debug(ex)
        End Try

        Return sReturn
    End Function

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Not IsNothing(OutlookPA) Then
                    ' FinalReleaseComObject drops every reference to the runtime callable wrapper,
                    ' so any other holder of this accessor loses it too.
                    ElriZa.Services.Utils.ComObjects.FinalRelease(OutlookPA)
                End If

                Me.OutlookPA = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Function GetPropertyFromRedemptionMail(rdoMailItem As Object, propertyName As String) As String
        Dim returnString = String.Empty

        Try
            _logger.Debug($"Try getting '{propertyName}' property via Redemption ...")
            ' Redemption Fields are read with the same namespaced name, so values match those
            ' written through SetValue.
            returnString = rdoMailItem.Fields(ConstructPropertyName(propertyName))

            _logger.Debug($"Try getting '{propertyName}' property via Redemption ... got value '{returnString}'")
        Catch ex As Exception
            _logger.Debug(ex, $"Try getting '{propertyName}' property via Redemption failed '{ex.Message}'")
        End Try

        Return returnString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
