Namespace OfficeApplications.Excel

    ''' <summary>
    ''' A merged legal aid workbook is also handed to the legal aid bulk upload as a copy of its own,
    ''' where the request names one (Legal_Aid_Bulk_Upload_Path); other requests leave it alone.
    ''' </summary>
    Friend Module LegalAidBulkUpload

        Friend Sub ProduceLegalAidBulkUploadWorbook(ByVal oXML As XElement, ByVal oWorkbook As LEAPWorkbook)
            Dim sPath As String = oXML.<Legal_Aid_Bulk_Upload_Path>.Value
            If String.IsNullOrEmpty(sPath) Then Return
            oWorkbook.ExcelWorkbook.SaveCopyAs(sPath)
        End Sub

    End Module

End Namespace
