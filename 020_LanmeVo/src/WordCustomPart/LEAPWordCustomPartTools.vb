Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word

Namespace WordCustomPart
Module LEAPWordCustomPartTools
    ' DO NOT CHANGE THIS FILE - It is common between Omega versions.

    Public Const sROOTXPATH As String = "/ns0:LEAPWordCustomPart[1]"

    ''' <summary>
    ''' Uses the Microsoft Office Word object model to reads the value of an element in the Custom XML part.
    ''' Only works when called from the main thread.
    ''' </summary>
    ''' <param name="oDocument">Word document</param>
    ''' <param name="sElementName">Name of the element</param>
    ''' <returns>Value stored in the XML part</returns>
    ''' <remarks>Only works when called from the main thread.</remarks>
    Public Function ReadElementValueUsingDocument(ByVal oDocument As Document, ByVal sElementName As String) As String

        ' Nothing means the part or the element is absent, which differs from an element with
        ' empty text.
        Dim sElementValue As String = Nothing

        Dim cp As CustomXMLPart = GetLEAPWordCustomPart(oDocument)

        If cp IsNot Nothing Then

            ' The element name goes into the XPath unescaped, and only the first matching element
            ' is read.
            Dim cn As CustomXMLNode = cp.SelectSingleNode(sROOTXPATH + "/" + sElementName + "[1]")

            If cn IsNot Nothing Then

                sElementValue = cn.Text

            End If

        End If

        Return sElementValue

    End Function

    Public Function GetLEAPWordCustomPart(ByVal oDocument As Document) As CustomXMLPart

        ' This is the only namespace that LEAPWord custom XML parts will ever use.

        Dim oPart As CustomXMLPart = Nothing

        ' The first non-built-in part with the namespace wins, and any further matching parts are
        ' ignored.
        For Each cp In oDocument.CustomXMLParts
            ' This literal must stay equal to LEAP_WORD_CUSTOMXMLPART, which this code does not
            ' reference.
            If cp.BuiltIn = False AndAlso cp.NamespaceURI = "http://LEAPWordCustomPart.com" Then
                oPart = cp
                Exit For
            End If
        Next

        Return oPart

    End Function

End Module
End Namespace
