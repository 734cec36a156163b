Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils
Imports MSWord = Microsoft.Office.Interop.Word
Imports MSOCore = Microsoft.Office.Core
Imports System.Xml
Imports ElriZa.Services.Utils.ErrorHandlerUtils

Namespace WordCustomPart
''' <summary>
''' a collection of tools used to manipulate and modify Microsoft Word documents.
''' </summary>
''' <remarks>
''' </remarks>
Public Module LEAPWordCustomPartTools
    Public Const LeapCustomPartNamespaceTable As String = "http://LEAPWordTableFields.com"
    Private ReadOnly _logger As ILogger = LoggerFactory.Create("LEAPWordCustomPartTools")

    ''' <summary>
    ''' the function will delete any general Document Variables that are no longer needed by LEAP
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <remarks>
    ''' <para>
    ''' LEAP uses Document Variables internally. One possible Document Variable is that point back to the default
    ''' table for the document. This function will delete the Document Variables because we use the Custom XML
    ''' part to store specific-to-document values.
    ''' </para>
    ''' </remarks>
    Private Function DeleteOldDocumentVariables(document As Object) As String
        ' Returns the LEAPDefaultTable value, or an empty string when there is none, no document
        ' or an error. An error can leave some variables already deleted.
        Dim defaultTableValue As String = String.Empty

        Dim tempVariableName As String = String.Empty
        Try
            If IsNothing(document) Then Return defaultTableValue

            ' Counts down because deleting a variable shifts the index of those after it, and
            ' counting up would skip entries.
            For i As Object = document.Variables.Count To 1 Step -1

                Dim variable As MSWord.Variable = CType(document.Variables(i), MSWord.Variable)

                tempVariableName = variable.Name

                ' The LEAP prefix match ignores case, but the LEAPDefaultTable match is exact, so
                ' a differently cased default-table variable is deleted without its value being
                ' kept. Variables without the prefix are left alone.
                If UCase(Left(tempVariableName, 4)) = "LEAP" Then
                    If tempVariableName = "LEAPDefaultTable" Then
                        'this code here is designed to carry forward a LEAPDefaultTable
                        'so that the code below might be used to define it in the CustomXML
                        defaultTableValue = variable.Value
                        variable.Delete()
                    Else
                        variable.Delete()
                    End If
                End If
            Next

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return defaultTableValue
    End Function

    ''' <summary>
    ''' used to clear out old and stale values from a document when switching from Template to Template.
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <param name="ourCustomPart">The LEAP Microsoft Word custom XML part of the document.</param>
    ''' <remarks>
    ''' <para>
    ''' LEAP is currently transitioning from the use of Document Variables (depending on the legacy code) to the
    ''' use of the Custom XML part of a Word document. The default table variable is being transitioned into the
    ''' Custom Part. This function is used at the time a document is being prepared for use (usually just before a 
    ''' Microsoft Word Template is applied against the document). Taking the basic theme of "every Template sets the
    ''' document up with everything the Template might need to work. It should come specific to the Template, but it
    ''' currently computering is not as efficient", the LEAP code is being modified so that every switch from Template to 
    ''' Template will dump the old Template data and reset it with the new Template data. This function is part of that
    ''' effort. This function deletes the default table value in the Custom XML part.
    ''' </para>
    ''' </remarks>
    Public Function Clear(document As Object, ourCustomPart As MSOCore.CustomXMLPart) As String
        ' Returns Nothing when either argument is Nothing. Otherwise it returns the part's
        ' LEAPDefaultTable value if present, else the variable value: Nothing with no variables,
        ' or an empty string when no variable is LEAPDefaultTable. Errors are only logged.
        Dim defaultTableValue As String = Nothing

        Try
            If IsNothing(document) Then Return defaultTableValue

            If IsNothing(ourCustomPart) Then Return defaultTableValue

            ' DoesElementExist finds the part again from the document rather than using
            ' ourCustomPart, so both should be the same LEAP part.
            If DoesElementExist(document, "LEAPDefaultTable") = False Then
                'when something goes wrong with creating the default table value, in the past, the code will see if it
                'should be placing that value in a Document Variable. This is still kind of needed until ALL the new
                'Word Custom Part code is finished and debugged. This code deletes any Document Variables it sees
                'and returns the defaultTableValue if it finds one, so that the result may be put into the new Word Custom Part
                'if it is not Nothing.
                If document.Variables.Count > 0 Then
                    defaultTableValue = DeleteOldDocumentVariables(document)
                    ' A variable holding the text NULL maps to Nothing; any other text, including
                    ' empty, is returned as is.
                    If defaultTableValue = "NULL" Then defaultTableValue = Nothing
                End If
            Else
                ' The custom part value wins. It is read before the element is deleted, and any
                ' LEAPDefaultTable variable deleted below is discarded.
                defaultTableValue = ReadElementValue(ourCustomPart, "LEAPDefaultTable")
                DeleteElement(ourCustomPart, "LEAPDefaultTable")
                If document.Variables.Count > 0 Then
                    DeleteOldDocumentVariables(document)
                End If
            End If


        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return defaultTableValue
    End Function

    ''' <summary>
    ''' writes out a Custom XML Part element to an XML Part in a Word document.
    ''' </summary>
    ''' <param name="ourCustomPart">The LEAP Microsoft Word custom XML part of the document.</param>
    ''' <param name="elementName">A string representing the name of the element to be written.</param>
    ''' <param name="elementValue">A string representing the value to be written to the element.</param>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to write one element to the custom part of a Word Document.
    ''' </para>
    ''' </remarks>
    Public Sub WriteOneElement(ByRef ourCustomPart As MSOCore.CustomXMLPart, elementName As String, elementValue As String)
        Try

            ' Only the part with exactly the LEAP namespace is written; any other part, or
            ' Nothing, returns silently.
            If IsNothing(ourCustomPart) OrElse ourCustomPart.NamespaceURI <> "http://LEAPWordCustomPart.com" Then Return

            ' The ns0 prefix must map to the LEAP namespace for this XPath to find the root.
            ' Children are added by AddNode with an empty namespace, which is why the child step
            ' has no prefix. The two must change together, or lookups miss and each write adds a
            ' duplicate.
            Dim rootCustomPartNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]")

            ' elementName is used as given, unlike the read and delete members, which strip
            ' spaces. A name that is not a valid XML name makes the XPath or AddNode throw, which
            ' shows the error dialog.
            Dim elementNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")

            If Not String.IsNullOrEmpty(elementValue) Then
                'Cleanup the string of any stray invalid XML characters.
                elementValue = New String(elementValue.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray())
            Else
                elementValue = String.Empty
            End If

            ' Only the first matching element is updated. A missing one is appended under the
            ' root, so repeated writes leave one element.
            If elementNode Is Nothing Then
                ourCustomPart.AddNode(rootCustomPartNode, elementName, "", Nothing, MSOCore.MsoCustomXMLNodeType.msoCustomXMLNodeElement, elementValue)
            Else
                elementNode.Text = elementValue
            End If
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

    End Sub

    ''' <summary>
    ''' writes out a Custom XML Part element to an XML Part in a Word document.
    ''' </summary>
    ''' <param name="ourCustomPart">The LEAP Microsoft Word custom XML part of the document.</param>
    ''' <param name="elementsDictionary">A Dictionary(of string, string) containing the names of the elements as the keys and element values as strings in the value component.</param>
    ''' <returns>A LEAPFunction Result (which is an Enumeration). Possible values are LEAPFunctionResult.Success, LEAPFunctionResult.Failure</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to write basic information to the custom part of the Word Document.
    ''' </para>
    ''' </remarks>
    Public Function WriteElements(ByRef ourCustomPart As MSOCore.CustomXMLPart, ByRef elementsDictionary As Dictionary(Of String, String)) As LEAPFunctionResult
        ' Returns Failure without a dialog when the part is Nothing or not the LEAP namespace, and
        ' Failure with the error dialog on any exception.
        Dim functionResult As LEAPFunctionResult = LEAPFunctionResult.Failure

        Dim elementName As String = String.Empty
        Dim rootCustomPartNode As MSOCore.CustomXMLNode
        Dim elementNode As MSOCore.CustomXMLNode
        Dim elementValue As String = String.Empty

        Try
            If IsNothing(ourCustomPart) OrElse ourCustomPart.NamespaceURI <> "http://LEAPWordCustomPart.com" Then Return functionResult

            rootCustomPartNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]")

            For Each elementNameValuePair As KeyValuePair(Of String, String) In elementsDictionary
                ' Spaces are removed from keys, so "Case ID" and "CaseID" name the same element,
                ' and whichever is written last wins.
                elementName = elementNameValuePair.Key.Replace(" ", String.Empty)
                elementNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")
                elementValue = elementNameValuePair.Value

                If Not String.IsNullOrEmpty(elementValue) Then
                    'Cleanup the string of any stray invalid XML characters.
                    elementValue = New String(elementNameValuePair.Value.Where(Function(ch) XmlConvert.IsXmlChar(ch)).ToArray())
                Else
                    elementValue = String.Empty
                End If

                If elementNode Is Nothing Then
                    ourCustomPart.AddNode(rootCustomPartNode, elementName, "", Nothing, MSOCore.MsoCustomXMLNodeType.msoCustomXMLNodeElement, elementValue)
                Else
                    elementNode.Text = elementValue
                End If
            Next
            ' The caller's dictionary is emptied only after every entry is written; on an
            ' exception it keeps its entries. An empty dictionary writes nothing and still returns
            ' Success.
            elementsDictionary.Clear()
            functionResult = LEAPFunctionResult.Success
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try

        Return functionResult

    End Function

    ''' <summary>
    ''' returns the value of an element of the Custom XML part of a Word document.
    ''' </summary>
    ''' <param name="ourCustomPart">The LEAP Microsoft Word custom XML part of the document.</param>
    ''' <param name="elementName">A string representing the name of the element to be read.</param>
    ''' <returns>A string representing the value read from the element. If nothing is found then an empty string is returned.</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to read a particular element of a Custom XML Part of a Word Document. 
    ''' </para><para>
    ''' NOTE: Please insure the element you are looking for is sent to the function without spaces. This function will remove any
    ''' spaces from the name before it gets the element from the XML Custom Part of the Word Document.
    ''' </para>
    ''' </remarks>
    Public Function ReadElementValue(ByRef ourCustomPart As MSOCore.CustomXMLPart, elementName As String) As String
        ' Returns an empty string for a missing part, a missing element, an empty element or an
        ' error, so it cannot tell these apart; DoesElementExist can. Errors are logged without a
        ' dialog.
        Dim elementValue As String = String.Empty
        Try
            If IsNothing(ourCustomPart) OrElse ourCustomPart.NamespaceURI <> "http://LEAPWordCustomPart.com" Then Return elementValue
            elementName = elementName.Replace(" ", String.Empty)
            Dim elementNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")
            If Not elementNode Is Nothing Then elementValue = elementNode.Text
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return elementValue
    End Function

    ''' <summary>
    ''' deletes an element of the Custom XML part of a Word document.
    ''' </summary>
    ''' <param name="ourCustomPart">The LEAP Microsoft Word custom XML part of the document.</param>
    ''' <param name="elementName">A string representing the name of the element to be deleted.</param>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to delete a particular element of a Custom XML Part of a Word Document. 
    ''' </para><para>
    ''' NOTE: Please insure the element you are looking for is sent to the function without spaces. This function will remove any
    ''' spaces from the name before it gets the element from the XML Custom Part of the Word Document and delete the element from
    ''' the custom part.
    ''' </para>
    ''' </remarks>
    Public Sub DeleteElement(ByRef ourCustomPart As MSOCore.CustomXMLPart, elementName As String)
        Try
            If IsNothing(ourCustomPart) OrElse ourCustomPart.NamespaceURI <> "http://LEAPWordCustomPart.com" Then Return

            elementName = elementName.Replace(" ", String.Empty)

            Dim elementNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")

            ' Only the first element with this name is deleted, and later duplicates remain.
            If Not elementNode Is Nothing Then elementNode.Delete()
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Determines if an element exists in the custom XML Part of a Word Document.
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <param name="elementName">A string representing the name of the element to be found.</param>
    ''' <returns>A Boolean (True | False) if the element is found.</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to determine if a particular element exists in a Custom XML Part of a Word Document.
    ''' </para>
    ''' </remarks>
    Public Function DoesElementExist(document As Object, elementName As String) As Boolean
        Dim result As Boolean = False
        Dim ourCustomPart As MSOCore.CustomXMLPart = Nothing
        Try
            If IsNothing(document) Then Return result

            elementName = elementName.Replace(" ", String.Empty)
            ' An object that is not a Word Document fails this cast, which is caught and gives
            ' False.
            ourCustomPart = GetCustomPartByNameSpaceUri(CType(document, MSWord.Document), "http://LEAPWordCustomPart.com")

            ' The lookup matches by substring, so this exact comparison rejects a part whose URI
            ' only contains the LEAP URI.
            If IsNothing(ourCustomPart) OrElse ourCustomPart.NamespaceURI <> "http://LEAPWordCustomPart.com" Then Return result

            Dim elementNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")

            If Not elementNode Is Nothing Then result = True
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        ourCustomPart = Nothing
        Return result
    End Function

    ''' <summary>
    ''' returns the value of an element of the Custom XML part of a Word document.
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <param name="elementName">A string representing the name of the element to be read.</param>
    ''' <returns>A string representing the value read from the element. If nothing is found then an empty string is returned.</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to read a particular element of a Custom XML Part of a Word Document. 
    ''' </para><para>
    ''' NOTE: This function expects to be sent a Word Document (in its entirety).
    ''' </para>
    ''' </remarks>
    Public Function ReadElementValueUsingDocument(document As MSWord.Document, elementName As String) As String
        Dim elementValue As String = String.Empty

        Try
            If IsNothing(document) Then Return elementValue

            ' Unlike ReadElementValue, this reads the part found by the substring match without
            ' the exact namespace check.
            Dim ourCustomPart As MSOCore.CustomXMLPart = GetCustomPartByNameSpaceUri(document, "http://LEAPWordCustomPart.com")

            If ourCustomPart Is Nothing Then Return elementValue

            elementName = elementName.Replace(" ", String.Empty)
            Dim elementNode As MSOCore.CustomXMLNode = ourCustomPart.SelectSingleNode("/ns0:LEAPWordCustomPart[1]/" + elementName + "[1]")
            If Not elementNode Is Nothing Then elementValue = elementNode.Text
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return elementValue
    End Function

    ''' <summary>
    ''' Creates a new LEAP-specific Word Custom XML Part IF one does not exist. Otherwise, it returns the existing one.
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <returns>a Custom XML Part object</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para>
    ''' </remarks>
    Public Function CreateLEAPWordCustomPart(document As MSWord.Document) As MSOCore.CustomXMLPart
        ' There is no catch here, so a Nothing document or a failed Add throws to the caller. The
        ' part is created once and reused after that, as long as the lookup URI and the URI
        ' written into the XML stay identical.
        Dim ourCustomPart As MSOCore.CustomXMLPart = GetCustomPartByNameSpaceUri(document, "http://LEAPWordCustomPart.com")

        If ourCustomPart Is Nothing Then
            ' The root takes the LEAP namespace as its default namespace, and WriteElements and
            ' WriteOneElement add their children under this root.
            ourCustomPart = document.CustomXMLParts.Add(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><LEAPWordCustomPart xmlns=""{0}""></LEAPWordCustomPart>", "http://LEAPWordCustomPart.com"))
        End If

        Return ourCustomPart
    End Function

    Public Function CreateCortoPromptRunnerCustomPart(document As MSWord.Document) As MSOCore.CustomXMLPart
        Dim ourCustomPart As MSOCore.CustomXMLPart = GetCustomPartByNameSpaceUri(document, "http://CortoPromptRunner.com")

        ' An existing part is returned unchanged, even if its DocumentClass text is not Prompt.
        If ourCustomPart Is Nothing Then
            ourCustomPart = document.CustomXMLParts.Add(String.Format("<?xml version=""1.0"" encoding=""utf-8"" ?><DocumentClass xmlns=""{0}"">Prompt</DocumentClass>", "http://CortoPromptRunner.com"))
        End If

        Return ourCustomPart
    End Function

    ''' <summary>
    ''' Determines if an Custom XML Part exists in a Word Document. Returns that MS Office document object (MSOCore.CustomXMLPart).
    ''' </summary>
    ''' <param name="document">The Microsoft Word document (object).</param>
    ''' <param name="nameSpaceUri">A string representing the namespace URI of the Custom XML Part.</param>
    ''' <returns>A Custom XML Part object of Nothing (Null). Is is the responsibility of the calling function to make further checks
    ''' upon the XML Part before beginning use of the value.</returns>
    ''' <remarks>
    ''' <para>
    ''' The LEAP Custom Part functions to write out things like the LEAP Case ID, Document ID and Default Table of
    ''' a Word Document so that they will be available at some time in the future. Currently, the LEAP product leaves
    ''' a Word document but and the information is lost. With the advent of the Word Custom Part, it is possible to 
    ''' store that information in a Word Document so that the LEAP Product can see what software created the document
    ''' and from which case it came.
    ''' </para><para>
    ''' This function is used to find the first non built-in Custom XML Part of a Word Document whose namespace URI contains the given value. 
    ''' </para>
    ''' </remarks>
    Public Function GetCustomPartByNameSpaceUri(document As MSWord.Document, nameSpaceUri As String) As MSOCore.CustomXMLPart
        Dim ourCustomPart As MSOCore.CustomXMLPart = Nothing

        Try
            If IsNothing(document) OrElse IsNothing(document.CustomXMLParts) Then Return ourCustomPart

            ' CustomXMLParts is a non-generic COM collection, so each item is cast before LINQ can
            ' use it.
            Dim customParts As IEnumerable(Of MSOCore.CustomXMLPart) = document.CustomXMLParts.Cast(Of Object).Select(Function(customPart) CType(customPart, MSOCore.CustomXMLPart))
            ' Built-in parts are skipped, and the namespace is matched by Contains, so the first
            ' non-built-in part whose URI includes the given text wins, in collection order. The
            ' query runs at FirstOrDefault, inside the try, so COM errors are caught and give
            ' Nothing.
            ourCustomPart = customParts.Where(Function(customPart) Not customPart.BuiltIn).Where(Function(customPart) customPart.NamespaceURI.ToString.Contains(nameSpaceUri)).FirstOrDefault
        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return ourCustomPart
    End Function

End Module
End Namespace
