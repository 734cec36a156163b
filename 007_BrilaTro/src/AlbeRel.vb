' Resolves a field's value for a matter. Paths starting with "apiTables" get placeholder data: the
' first sample entry if there is one, otherwise generated dummy data. All other paths are
' evaluated through the calculation service and then transformed by Op. GetChild derives nested
' fields that share the parent's settings.
Imports ElriZa.Services.Logging
Imports ValbeLio.Api
Imports HtmlAgilityPack
Imports ElriZa.Services.Utils
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json.Schema


Public Class AlbeRel
    Inherits AlbeRelBase

#Region "Constants"
    ''' <summary>
    ''' Returned in place of a null or empty computed value, so callers get a non-empty string that
    ''' shows nothing.
    ''' </summary>
    Private Const ZERO_WIDTH_SPACE_CHAR As String = ChrW(8203)
#End Region

#Region "Private Variables"
    ReadOnly _logger As ILogger = LoggerFactory.create("AlbeRel")
#End Region

#Region "Properties"
    Public Property format As String = String.Empty
    Public Property sampleData As JArray
    Public Property jsPath As String
    Public property propertyName As String = string.Empty
    Public Property fieldSchema As JSchema

    Public Property Op As ElriZa.Content.Contracts.Models.LeapValueOps
    ''' <summary>
    ''' Default property, so a caller can write field(info). Any exception is logged and the
    ''' property returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property valueFromMatter(talveRexumentInfo As ElriZa.Services.TalveRexumentInfo) As String
        Get
            Try
                If ReturnDummyData() Then
                    If sampleData IsNot Nothing AndAlso sampleData.Count > 0 Then
                        Return sampleData(0)
                    Else
                        Return ElriZa.Services.DummyData.GetDummyData(dataType, format, fieldSchema)
                    End If
                Else
                    ' Waits on the calculation service's result before Op is applied.
                    Dim val = CalcService.GetJSValue(talveRexumentInfo, jsPath).Result
                    val = ElriZa.Content.Models.LeapValue.PerformOperation(val, Op)
                    Return If(String.IsNullOrEmpty(val), ZERO_WIDTH_SPACE_CHAR, val)
                End If
            Catch ex As Exception
                _logger.Error(ex, Nothing)
            End Try
            Return Nothing
        End Get
    End Property

     Protected Function ReturnDummyData As Boolean
        Return IsApiTableField()
    End Function

    Public Function IsApiTableField() As Boolean
        ' For example, "apiTables.rows" is True, "matter.apiTables" is False and a Nothing path is
        ' False.
        Return jsPath IsNot Nothing AndAlso jsPath.StartsWith("apiTables")
    End Function

    Public Function GetChild(key As String) As AlbeRel
        ''First create a new Object based on me
        Dim oFieldChild As AlbeRel = Me.MemberwiseClone

        ' MemberwiseClone is shallow, so the child shares sampleData and fieldSchema with its
        ' parent. For example, path "matter.client" with key "name" becomes "matter.client.name";
        ' a Nothing path gives ".name".
        oFieldChild.jsPath = oFieldChild.jsPath & "." & key

        Return oFieldChild
    End Function

    Public Function HasSchema() As Boolean
        Return Not fieldSchema Is Nothing
    End Function

#End Region

End Class
