Imports System.Text
Imports System.Xml.Linq
Imports System.IO
Imports Microsoft.Office.Core
Imports ElriZa.Services.Logging
Imports BrilaTro.DocumentVariable.WordDocumentVariableTools
Imports ElriZa.Services.Utils.ErrorHandlerUtils

Namespace QuabeTix
''' <summary>
''' These functions save various document fields to a custom part, when 
''' a cloned document is created for modification (CO31 version control).
''' When the document is restored from clone, the fields can be restored
''' from here and don't come from the DB. This means that product default
''' names cannot be changed during modification.
''' </summary>
''' <remarks></remarks>
Public Module WordMacroFieldsCustomPart

    Private ReadOnly _logger As ILogger = LoggerFactory.Create(NameOf(WordMacroFieldsCustomPart))

    ''' <summary>
    ''' The path is plain concatenation, so LEAPTempPath must already end with a separator. For
    ''' example, "X\" and code "42" give "X\QuabeTix42.TXT".
    ''' </summary>
    Private ReadOnly Property MacroFieldsFileName(oWordDoc As Object) As FileInfo
        Get
            Dim fileName As FileInfo

            Dim uniqueCode As String = ReadDocumentVariable(oWordDoc, "LEAPUniqueCode")
            Dim tempCodePath As String = ReadDocumentVariable(oWordDoc, "LEAPTempPath")

            fileName = New FileInfo($"{tempCodePath}QuabeTix{uniqueCode}.TXT")

            Return fileName

        End Get
    End Property

    ''' <summary>
    ''' Delete the QuabeTix custom part, if it exists
    ''' </summary>
    ''' <param name="oWordDocument">Word document to delete the custom part from</param>
    Public Sub Delete(oWordDocument As Object)
        Dim macroFieldsCustomPart As CustomXMLPart = Nothing
        Try

            ' If several parts match, only the last one found is kept and deleted.
            For Each xmlPart In oWordDocument.CustomXMLParts

                ' Word's built-in parts are never touched, even if their namespace matched.
                If xmlPart.BuiltIn = False AndAlso xmlPart.NamespaceURI = "http://QuabeTix.com" Then
                    ' This is the QuabeTix custom part
                    macroFieldsCustomPart = xmlPart
                End If
            Next

            ' A document without this part is left unchanged and nothing is logged.
            If Not macroFieldsCustomPart Is Nothing Then
                macroFieldsCustomPart.Delete()
                _logger.Debug("QuabeTix.Delete(): Success - this customXMLPart has been deleted")
            End If
        Catch ex As Exception
            ' Errors are logged and shown but not rethrown, so callers cannot tell that the delete
            ' failed.
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try


    End Sub


    ''' <summary>
    ''' Populate the QuabeTix custom part
    ''' </summary>
    ''' <param name="oWordDocument">Word document that contains macro fields custom part</param>
    ''' <param name="macroFieldsCustomPart">QuabeTix custom part</param>
    Public Sub PopulateCustomPart(oWordDocument As Object, macroFieldsCustomPart As CustomXMLPart)
        Try
            ' The file alternates name and value, each ended by Chr(255). For example,
            ' "A",255,"1",255,"B",255,255 gives A = "1" and B = "".
            Dim vbCarriageReturn As String = Chr(255)
            Dim fileStreamText As String = String.Empty
            Dim charPosition As Integer = 0
            Dim nextCarriageReturnPosition As Integer = 0
            Dim macroFieldItemName As String = String.Empty
            Dim macroFieldItemNextValue As String = String.Empty
            ' Dictionary.Add throws on a repeated field name, which ends parsing in the Catch
            ' below, so nothing is appended to the part.
            Dim macroFieldsDictionary As New Dictionary(Of String, String)

            ' Parts with any other namespace are ignored silently.
            If macroFieldsCustomPart.NamespaceURI <> "http://QuabeTix.com" Then Exit Sub

            Dim fileStream As FileInfo = MacroFieldsFileName(oWordDocument)
            ' With no saved-values file, the part is left as it is, without error.
            If fileStream.Exists = False Then Exit Sub

            ' Read text file into a string
            Using textStream As New StreamReader(fileStream.FullName, Encoding.UTF7)

                Dim length As Long = fileStream.Length
                fileStreamText = textStream.ReadToEnd()
            End Using


            ' Search until end of string (-1)
            Do Until nextCarriageReturnPosition = -1

                ' Find a carriage return character (Chr(255))
                nextCarriageReturnPosition = fileStreamText.IndexOf(vbCarriageReturn, charPosition)  ' vbCarriageReturn

                ' Text after the last Chr(255) is not a complete name and is dropped.
                If nextCarriageReturnPosition = -1 Then Exit Do


                ' Store macro name
                macroFieldItemName = fileStreamText.Substring(charPosition, nextCarriageReturnPosition - charPosition)

                ' Update character string position
                charPosition = nextCarriageReturnPosition + 1


                ' Find next carriage return
                nextCarriageReturnPosition = fileStreamText.IndexOf(vbCarriageReturn, charPosition)

                ' A name whose value has no closing Chr(255) is dropped.
                If nextCarriageReturnPosition = -1 Then Exit Do

                ' Store macro next value
                If nextCarriageReturnPosition = charPosition Then
                    macroFieldItemNextValue = String.Empty
                Else
                    macroFieldItemNextValue = fileStreamText.Substring(charPosition, nextCarriageReturnPosition - charPosition)
                End If

                ' Add (name, value) as the next pair in the dictionary
                macroFieldsDictionary.Add(macroFieldItemName, macroFieldItemNextValue)

                ' Update character string position
                charPosition = nextCarriageReturnPosition + 1

            Loop

            ' Create XML from dictionary
            Dim macroFieldsCustomPartXML As XElement = CreateMacroFieldsXML(macroFieldsDictionary)

            ' Add child node to macro fields custom part
            macroFieldsCustomPart.SelectSingleNode("/ns0:QuabeTix[1]").AppendChildSubtree(macroFieldsCustomPartXML.ToString)

            _logger.Debug("QuabeTix.PopulateCustomPart(): Success")

        Catch ex As Exception
            ' Failures are shown to the user but not rethrown, so the part may be left without
            ' MacroFieldsData.
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            _logger.Debug("QuabeTix.PopulateCustomPart(): Failed")
        End Try

    End Sub

    ''' <summary>
    ''' Builds MacroFieldsData with one child per dictionary key. Each key is used as an XML element
    ''' name, so a key that is not a valid name throws, and whatever was built before it is still
    ''' returned.
    ''' </summary>
    Private Function CreateMacroFieldsXML(macroFieldsDictionary As Dictionary(Of String, String)) As XElement
        Dim macroFieldsXML As New XElement(XName.Get("MacroFieldsData"))
        macroFieldsXML.Add("")
        Dim macroFieldsCustomPartXML As XElement = New XElement(macroFieldsXML)
        Dim valueList As String()
        Dim valueListCount As Integer
        Dim valueListElement As XElement
        Try

            ' Add values to macro fields custom part XML
            For Each macroFieldsItem In macroFieldsDictionary

                ' Create macro field XML element
                Dim macroFieldItemXML As XElement = New XElement(XName.Get(macroFieldsItem.Key))

                ' Populate macro field XML element
                ' Multiple values converted to XML elements
                ' All empty values should be recorded as empty strings
                ' Macro fields with one or more name value table deletes should be recorded
                ' Cloned value lists for table SETs should be recorded
                valueList = macroFieldsItem.Value.Split(Chr(254))
                ' Several values in one field are joined by Chr(254). For example, "a",254,"b"
                ' splits into two items, and each goes into its own Value element.
                valueListCount = valueList.Count

                ' The field element is added after this block whether or not it got any Value
                ' child, so a field without values is still recorded as an empty element.
                If valueListCount > 1 Then

                    For Each valueItem In valueList
                        Dim valueElement As New XElement(XName.Get("Value"))
                        valueElement.Add("")

                        valueListElement = New XElement(valueElement)

                        If valueItem IsNot String.Empty Then
                            valueListElement.SetValue(valueItem)
                        End If
                        macroFieldItemXML.Add(valueListElement)

                    Next

                ElseIf valueListCount = 1 Then

                    If valueList(0) IsNot String.Empty Then
                        Dim valueElement As New XElement(XName.Get("Value"))
                        valueElement.Add("")

                        valueListElement = New XElement(valueElement)
                        valueListElement.SetValue(valueList(0))
                        macroFieldItemXML.Add(valueListElement)
                    End If
                End If

                ' Add macro field XML element to macro fields custom part XML element
                macroFieldsCustomPartXML.Add(macroFieldItemXML)

            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
            _logger.Debug("CreateMacroFieldsXML(): Failed")
        End Try

        _logger.Debug("CreateMacroFieldsXML(): Success")
        Return macroFieldsCustomPartXML
    End Function

End Module
End Namespace
