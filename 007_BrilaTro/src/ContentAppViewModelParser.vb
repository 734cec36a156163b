' Turns content app XML into a LeapTemplate. The root must be a ContentApp element with a
' ViewModel child. Each child of its Tables element becomes a list table, the settings group or a
' named group, with columns or values drawn from the Fields element. A field belongs to a table
' when its TableId attribute equals that table's Id. Both public entry points validate first, so
' malformed or wrongly rooted XML throws ApplicationException before any field is read.
Imports ElriZa.Templates.Editor
Imports System.Xml
Imports System.Xml.Linq

Public Class ContentAppViewModelParser
    Private Class ContentApp
        Property ContentAppRoot As XElement
        Property ViewModelElement As XElement
    End Class

    ''' <summary>
    ''' The region goes straight to the LeapTemplate constructor. Tables are built only when both
    ''' Tables and Fields exist, because their columns come from Fields, and single values are added
    ''' after the tables.
    ''' </summary>
    Public Function Parse(ByVal contentAppXml As String, ByVal region As String) As LeapTemplate
        Dim contentApp As ContentApp = ParseAndValidateContentAppXml(contentAppXml)
        Dim tables As XElement = contentApp.ViewModelElement.Element("Tables")
        Dim fields As XElement = contentApp.ViewModelElement.Element("Fields")
        Dim templateName As String = ParseTemplateName(contentApp.ContentAppRoot)
        Dim ContentAppTemplate As New LeapTemplate(templateName, region)
        If (tables IsNot Nothing) AndAlso (fields IsNot Nothing) Then
            For Each Table As XElement In tables.Elements
                ParseTablesOrGroups(Table, fields, ContentAppTemplate)
            Next

        End If
        If fields IsNot Nothing Then
            Dim SingleValues As List(Of SingleValue) = ParseSingleValues(fields)
            For Each singleValue In SingleValues
                ContentAppTemplate.SingleValues.Add(singleValue)
            Next

        End If
        Return ContentAppTemplate

    End Function
    Public Function ParseTemplateNameOnly(contentAppXml As String)
        Dim contentApp As ContentApp = ParseAndValidateContentAppXml(contentAppXml)
        Dim templateName As String = ParseTemplateName(contentApp.ContentAppRoot)
        Return templateName
    End Function

    ''' <summary>
    ''' Normalises the name, so "Client Details" becomes "clientdetails". A missing Name attribute
    ''' throws here.
    ''' </summary>
    Private Function ParseTemplateName(contentAppRoot As XElement) As String
        Return contentAppRoot.Attribute("Name").Value.ToLower().Replace(" ", String.Empty)

    End Function

    Private Function ParseAndValidateContentAppXml(ByVal contentAppXml As String) As ContentApp
        Dim contentApp As New ContentApp
        ' Any parse failure is rewrapped, so callers see one exception type and the original is
        ' kept as the inner exception.
        Try
            contentApp.ContentAppRoot = XElement.Parse(contentAppXml)
        Catch ex As Exception
            Throw New System.ApplicationException("Invalid content app xml file", ex)
        End Try

        ' The string converts to an XName with no namespace, so a root element in any namespace is
        ' rejected.
        If (contentApp.ContentAppRoot.Name <> "ContentApp") Then Throw New System.ApplicationException("Invalid content app xml file")
        contentApp.ViewModelElement = contentApp.ContentAppRoot.Element("ViewModel")

        If (contentApp.ViewModelElement Is Nothing) Then Throw New System.ApplicationException("Cannot find ViewModel element")
        Return contentApp
    End Function

    Private Function ParseSingleValues(ByVal fieldsElement As XElement) As List(Of SingleValue)
        Dim singleValues As New List(Of SingleValue)
        ' CType of a missing attribute gives Nothing, which does not equal "". Only fields that
        ' carry an empty TableId attribute count as single values, and fields with no TableId at
        ' all are skipped.
        Dim singleElements = fieldsElement.Elements.Where(Function(a) String.Equals(CType(a.Attribute("TableId"), String), ""))
        For Each fieldElement In singleElements
            Dim singleValue As SingleValue = ParseSingleValue(fieldElement)
            singleValues.Add(singleValue)
        Next
        Return singleValues
    End Function


    Private Function ParseSingleValue(ByVal fieldElement As XElement) As SingleValue
        Dim name As String = fieldElement.Attribute("Name").Value

        ' The "String" data type passed here is replaced by the lowercased DataType attribute.
        ' Name and DataType must both be present, or .Value throws.
        Dim singleValue As New SingleValue(String.Empty, name, String.Empty, "String")
        Dim datatype = fieldElement.Attribute("DataType").Value
        singleValue.Datatype = datatype.ToLower()
        Return singleValue
    End Function
    ''' <summary>
    ''' Branch order matters: ModelType "List" wins even for a table named settings, and the
    ''' settings check is case-sensitive.
    ''' </summary>
    Private Sub ParseTablesOrGroups(ByVal tableElement As XElement, ByVal fieldsElement As XElement, ByVal template As LeapTemplate)
        Dim modeltype As String = tableElement.Attribute("ModelType").Value()
        Dim ModelName As String = tableElement.Attribute("Name").Value()
        Dim tableId As String = tableElement.Attribute("Id").Value
        Dim tableFieldElements = fieldsElement.Elements.Where(Function(a) String.Equals(CType(a.Attribute("TableId"), String), tableId))

        ' Example: a table with Id="3", Name="Parties" and ModelType="List", plus fields A and B
        ' with TableId="3", gives TableValue "Parties" with columns A and B and one empty row. A
        ' list with no matching fields adds nothing.
        If modeltype = "List" Then
            Dim columns = (From fieldElement In tableFieldElements
                Select fieldElement.Attribute("Name").Value).ToList

            If columns.Count > 0 Then
                Dim tableValue = New TableValue(ModelName, columns, Nothing)
                tableValue.AddEmptyRow()
                template.Tables.Add(tableValue)
            End If

        ElseIf ModelName = "settings" Then
            For Each fieldElement In tableFieldElements
                Dim singleValue As SingleValue = ParseSingleValue(fieldElement)
                template.Setting.Fields.Add(singleValue)
            Next
        Else
            Dim groupedSingleValues As New GroupedSingleValues(ModelName)
            For Each fieldElement In tableFieldElements
                Dim singleValue As SingleValue = ParseSingleValue(fieldElement)
                groupedSingleValues.AddField(singleValue)
            Next
            template.GroupedSingleValues.Add(groupedSingleValues)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same TableId matching as ParseTablesOrGroups and returns the names in document
    ''' order.
    ''' </summary>
    Private Function ParseTableFields(ByVal fieldsElement As XElement, ByVal tableId As String) As String()
        Dim tableFieldElements = fieldsElement.Elements.Where(Function(a) String.Equals(CType(a.Attribute("TableId"), String), tableId))
        Dim fieldNames = (From fieldElement In tableFieldElements
                Select fieldElement.Attribute("Name").Value).ToArray()
        Return fieldNames
    End Function
End Class
