Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Global.Leap.PdfPrinting

    ''' <summary>
    ''' Turns matter documents into PDF files and joins PDF files into one: Word converts a document
    ''' (the host's Word, as for any other document it opens), PDFsharp joins and protects the files.
    ''' A password makes the PDF open only with it; a LEAP-locked document's PDF cannot be changed.
    ''' </summary>
    Public Class PdfService
        Implements IDisposable

        Private _wordApplication As Object
        Private _didWeStartWord As Boolean

        ''' <summary>Saves sInputFile as the PDF sOutputFile (Word is started when none runs, as for printing).</summary>
        Public Sub Convert(ByVal sInputFile As String, ByVal sOutputFile As String, ByVal sPassword As String, ByVal bLeapLocked As Boolean)
            If _wordApplication Is Nothing Then BrilaTro.CaptureWordSession(_didWeStartWord, False)
            If _wordApplication Is Nothing Then _wordApplication = BrilaTro.OfficeApplications.Word.Word.WordApplication
            Dim oDocument As Object = _wordApplication.Documents.Open(sInputFile, ReadOnly:=True, Visible:=False)
            Try
                oDocument.SaveAs2(FileName:=sOutputFile, FileFormat:=BrilaTro.OfficeApplications.Word.WordSaveFormat.wdFormatPDF)
            Finally
                oDocument.Close(SaveChanges:=False)
            End Try
            If Not String.IsNullOrEmpty(sPassword) OrElse bLeapLocked Then
                Dim oPdf As PdfDocument = PdfReader.Open(sOutputFile, PdfDocumentOpenMode.Modify)
                Protect(oPdf, sPassword, bLeapLocked)
                oPdf.Save(sOutputFile)
            End If
        End Sub

        ''' <summary>
        ''' Joins the PDF files (path → the name of the document it came from) in order into sOutputFile;
        ''' with bAddBookmarks each document's first page gets a bookmark with its name.
        ''' </summary>
        Public Sub Merge(ByVal dFiles As Dictionary(Of String, String), ByVal sOutputFile As String, ByVal sPassword As String, ByVal bAddBookmarks As Boolean)
            Using oOutput As New PdfDocument()
                For Each kvFile In dFiles
                    Using oInput As PdfDocument = PdfReader.Open(kvFile.Key, PdfDocumentOpenMode.Import)
                        Dim oFirstPage As PdfPage = Nothing
                        For Each oPage As PdfPage In oInput.Pages
                            Dim oAdded As PdfPage = oOutput.AddPage(oPage)
                            If oFirstPage Is Nothing Then oFirstPage = oAdded
                        Next
                        If bAddBookmarks AndAlso oFirstPage IsNot Nothing Then oOutput.Outlines.Add(System.IO.Path.GetFileNameWithoutExtension(kvFile.Value), oFirstPage)
                    End Using
                Next
                Protect(oOutput, sPassword, False)
                oOutput.Save(sOutputFile)
            End Using
        End Sub

        Private Shared Sub Protect(ByVal oPdf As PdfDocument, ByVal sPassword As String, ByVal bLeapLocked As Boolean)
            If Not String.IsNullOrEmpty(sPassword) Then oPdf.SecuritySettings.UserPassword = sPassword
            If bLeapLocked Then
                oPdf.SecuritySettings.OwnerPassword = Guid.NewGuid().ToString()
                oPdf.SecuritySettings.PermitModifyDocument = False
                oPdf.SecuritySettings.PermitAnnotations = False
                oPdf.SecuritySettings.PermitFormsFill = False
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _didWeStartWord Then BrilaTro.CleanUpWordSession()
            _wordApplication = Nothing
        End Sub

    End Class

End Namespace
