' Keeps two Excel options in memory, both defaulting to True, and moves them to and from an
' "Excel" element inside a larger settings XML tree. ReadExcelSettings loads them from that
' element, and SaveExcelSettings writes them back into it.
Imports System.Xml.Linq

Namespace My
''' <summary>
''' Contains common functions and procedures used by the Excel Task Pane and potentially other areas of the Excel object
''' </summary>
Public Module ExcelSettings
#Region "Settings"
   Public Property ScreenUpdating() As Boolean = True
   Public Property PromptForReasonOnDocumentSave() As Boolean = True

#End Region

#Region "Read Settings"
   ''' <summary>
   ''' Each value is read from the child of the same name that SaveExcelSettings writes, so the two
   ''' methods must keep their element names in step.
   ''' </summary>
   Friend Sub ReadExcelSettings(ByVal oSettingsXML As XElement)

      Dim xeExcel As IEnumerable(Of XElement) = oSettingsXML.Elements("Excel")
      ScreenUpdating = xeExcel.Elements("ScreenUpdating").Value.ToBoolean()
      PromptForReasonOnDocumentSave = xeExcel.Elements("PromptReasonOnDocumentSave").Value.ToBoolean()
   End Sub
#End Region

#Region "Save Settings"
   Friend Sub SaveExcelSettings(ByRef oSettingsXML As XElement)
      Try
         Dim xeFax As XElement = Nothing

         ' Every existing "Excel" child is removed first, so repeated saves leave exactly one.
         oSettingsXML.Elements.Where(Function(oRecord) oRecord.Name = "Excel").Remove()

         Dim xeExcel = New XElement("Excel")
         With xeExcel
            .Add(New XElement("ScreenUpdating"))
            ' Boolean.ToString stores the text "True" or "False".
            .Elements("ScreenUpdating").First.Add(ScreenUpdating.ToString)

            .Add(New XElement("PromptReasonOnDocumentSave"))
            .Elements("PromptReasonOnDocumentSave").First.Add(PromptForReasonOnDocumentSave.ToString)
         End With

         xeFax = New XElement(xeExcel)
         oSettingsXML.Add(xeFax)
      Catch ex As Exception
         ' Any failure is rethrown as BrilaTroException, with the original exception kept as its
         ' inner exception.
         Throw New BrilaTroException(ex.Message, ex)
      End Try
   End Sub
#End Region

End Module
End Namespace
