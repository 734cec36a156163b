' Keeps two suggested-search flags in module-wide properties, which are loaded from and written
' back to a "SuggestedSearch" child of the settings XML element.
Imports System.Runtime.CompilerServices
Imports System.Xml.Linq
Imports ElriZa.Extensions
Imports ElriZa.Framework

Namespace My
Public Module SuggestedSearchSettings

#Region " Val "

    Public Property Enabled As Boolean = True
    Public Property IncludeSubject As Boolean = True

#End Region

#Region " Methods "

    Friend Sub ReadSuggestedSearchSettings(ByVal oSettingsXML As XElement)
        Dim oData As IEnumerable(Of XElement) = oSettingsXML.Elements("SuggestedSearch")

        ' Value reads only the first matching element and is Nothing when none exists; what each
        ' flag becomes then depends on ToBoolean.
        Enabled = oData.Elements("Enabled").Value.ToBoolean
        IncludeSubject = oData.Elements("IncludeSubject").Value.ToBoolean
    End Sub

    Friend Sub SaveSuggestedSearchSettings(ByRef oSettingsXML As XElement)
        Dim oNewElement As XElement = Nothing
        Try
            ' Remove the current node
            oSettingsXML.Elements().Where(Function(oRecord) oRecord.Name = "SuggestedSearch").Remove()

            ' Add group settings
            Dim oDocumentElements As New XElement("SuggestedSearch")
            oDocumentElements.Add(New XElement("Enabled", Enabled.ToString))
            oDocumentElements.Add(New XElement("IncludeSubject", IncludeSubject.ToString))

            ' The XElement copy constructor makes a deep copy, so the element added to the
            ' settings is not the one built above.
            oNewElement = New XElement(oDocumentElements)
            ' Any earlier SuggestedSearch elements were removed first, so repeated saves leave a
            ' single section.
            oSettingsXML.Add(oNewElement)

        Catch ex As Exception

            ' The original exception is kept as the inner exception.
            Throw New BrilaTroException(ex.Message, ex)

        End Try
    End Sub

#End Region

End Module
End Namespace
