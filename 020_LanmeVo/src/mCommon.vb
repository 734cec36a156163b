' Shared helpers for a Word add-in: they look up bookmarks and tables in a Word document, map enum
' values to their descriptions, parse text as a Boolean, report errors and detect the server
' region from marker files. A table is identified by a bookmark whose name begins with LOWBT_.
' ReturnTableID returns that bookmark name, and ReturnSectionXML turns it back into a GUID to find
' the matching XML section. ReturnEnum uses ReturnEnumDescription to compare each enum value's
' display text. Most helpers catch their own exceptions, then log the error, show it and return
' their default result.
Imports System.IO
Imports ElriZa.Services.Utils

Module mCommon

    ''' <summary>
    ''' Module-wide logger shared by the helpers below.
    ''' </summary>
    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("mCommon")

    ''' <summary>
    ''' Names are compared case-insensitively by upper-casing both sides, so "Total" matches
    ''' "TOTAL". If enumerating the bookmarks fails, the error is logged and shown, and the result
    ''' is False unless a match was already found.
    ''' </summary>
    Public Function BookmarkExists(oDocument As Microsoft.Office.Interop.Word.Document, ByVal sName As String) As Boolean

        Dim bExists As Boolean = False

        Try

            For Each oBookmark As Microsoft.Office.Interop.Word.Bookmark In oDocument.Bookmarks

                If oBookmark.Name.ToUpper = sName.ToUpper Then

                    bExists = True
                    Exit For

                End If

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        _logger.Debug(String.Format("BookmarkExists: {0} = {1}", sName, bExists))
        Return bExists

    End Function

    ''' <summary>
    ''' Wraps the text in double quotes (Chr(34)), so abc becomes "abc". Quotes already inside the
    ''' text are not escaped.
    ''' </summary>
    Public Function EncloseInQuotes(ByVal sText As String)

        Return String.Format("{0}{1}{0}", Chr(34), sText)

    End Function

    ''' <summary>
    ''' Logs the exception, then tries to write it to the Windows event log under the assembly name.
    ''' A failed event log write is only logged, so the message box still appears.
    ''' </summary>
    Public Sub ErrorHandler(ByVal oEx As Exception, Optional ByVal bShowError As Boolean = True)

        _logger.Debug(oEx, Nothing)

        Try

            EventLog.WriteEntry(My.Application.Info.AssemblyName, oEx.ToString())

        Catch ex As Exception

            _logger.Debug(ex, Nothing)

        End Try

        If bShowError Then

            MsgBox(oEx.Message, MsgBoxStyle.Critical, My.Application.Info.Title)

            'If the CTRL key is down, show the full message as well
            If My.Computer.Keyboard.CtrlKeyDown Then MsgBox(oEx.ToString(), MsgBoxStyle.Critical, My.Application.Info.Title)

        End If

    End Sub

    ''' <summary>
    ''' Unlike ReturnTableID, this does not catch exceptions, so a failure while reading the
    ''' bookmarks reaches the caller.
    ''' </summary>
    Public Function IsWordBillTable(oTable As Microsoft.Office.Interop.Word.Table) As Boolean

        'Checks that a table is a LEAP WordBill table by searching its bookmarks for something starting with "LOWBT_"

        Dim bResult As Boolean = False

        For Each oBookmark As Microsoft.Office.Interop.Word.Bookmark In oTable.Range.Bookmarks
            ' The prefix test ignores case, and one matching bookmark inside the table range is
            ' enough.
            If oBookmark.Name.ToUpper.StartsWith("LOWBT_".ToUpper) Then bResult = True : Exit For
        Next

        Return bResult

    End Function

    ''' <summary>
    ''' Returns 0 both on no match and on error, so a caller cannot tell a miss from an enum member
    ''' whose value is 0. ReturnEnumDescription falls back to the member name, so a value without a
    ''' Description attribute matches on its name, ignoring case.
    ''' </summary>
    Public Function ReturnEnum(oEnum As Type, sDescription As String) As Integer
        ' Finds an enum with a matching description or, in the absence, an enum with a matching constant name

        Dim Result As Integer = 0

        Try

            For Each oValue In [Enum].GetValues(oEnum)

                If String.Compare(sDescription, ReturnEnumDescription(oValue), True) = 0 Then Result = oValue : Exit For

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' The attribute is read from the member whose name equals the value's ToString. A value that
    ''' is not a named member has no such member, so GetMember(...)(0) throws, the error is reported
    ''' and the plain ToString text is returned.
    ''' </summary>
    Public Function ReturnEnumDescription(oEnum As [Enum]) As String

        Dim Result As String = oEnum.ToString()
        Dim attributes = Nothing

        Try

            attributes = oEnum.GetType().GetMember(oEnum.ToString())(0).
                     GetCustomAttributes(GetType(DescriptionAttribute), False)

            If attributes.Length > 0 Then Result = attributes(0).Description

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        attributes = Nothing

        Return Result

    End Function

    ''' <summary>
    ''' Returns the full bookmark name of the first LOWBT_ bookmark in the table, prefix included,
    ''' or an empty string when there is none.
    ''' </summary>
    Public Function ReturnTableID(oTable As Microsoft.Office.Interop.Word.Table) As String

        Dim Result As String = String.Empty

        Try

            For Each oBookmark As Microsoft.Office.Interop.Word.Bookmark In oTable.Range.Bookmarks

                If oBookmark.Name.ToUpper.StartsWith("LOWBT_".ToUpper) Then Result = oBookmark.Name : Exit For

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Spaces in the section name become underscores, so "Client Details" and "Name" give
    ''' "Client_Details_Name".
    ''' </summary>
    Friend Function ReturnSectionFieldName(ByVal sSectionName As String, ByVal sFieldName As String) As String

        'Returns the variable name for a given document variable

        Return String.Format("{0}_{1}", sSectionName.Replace(" ", "_"), sFieldName)

    End Function

    ''' <summary>
    ''' After the case-sensitive removal of LOWBT_, 32 hex characters are split 8-4-4-4-12 into the
    ''' dashed GUID form. A remainder shorter than 20 characters makes Substring throw, and nothing
    ''' here catches it. Returns Nothing when neither lookup finds the GUID.
    ''' </summary>
    Friend Function ReturnSectionXML(ByVal oWordBillXML As XElement,
                                        ByVal sTableID As String
                                        ) As XElement

        Dim oResult As XElement = Nothing
        Dim sInvoiceItemGUID As String = String.Empty

        'Get the section guid from the table bookmark...
        sInvoiceItemGUID = sTableID.Replace("LOWBT_", "")

        'We need to revert the wordbill guid to the invoice item guid. The LEAP section table GUID is
        'constructed by stripping the dashes and inserting the LOWBT_ prefix. 
        '00000000-0000-0000-0000-00000000 = 36 characters http://msdn.microsoft.com/en-us/library/windows/desktop/aa373931(v=vs.85).aspx	
        sInvoiceItemGUID = String.Format("{0}-{1}-{2}-{3}-{4}",
                                            sInvoiceItemGUID.Substring(0, 8),
                                            sInvoiceItemGUID.Substring(8, 4),
                                            sInvoiceItemGUID.Substring(12, 4),
                                            sInvoiceItemGUID.Substring(16, 4),
                                            sInvoiceItemGUID.Substring(20))

        'First see if there is an XelementXML record (0-many) whose InvoiceItemGUID equals this table bookmark...
        oResult = (From oRecord As XElement In
                        oWordBillXML.Elements("Invoice_DisplayItems").Elements
                    Where
                    oRecord.Elements("InvoiceItem_GUID").Value = sInvoiceItemGUID
                    ).FirstOrDefault

        'If the document does not have a WordBillXML section for this table object, look at the supplied
        'WordBill section. If there is a match on one of these entries, this will act as a template section...
        If IsNothing(oResult) Then
            ' This fallback matches on a GUID attribute of the root's direct children rather than
            ' on a child element, and the comparison is case-sensitive.
            oResult = (From oRecord As XElement In
                            oWordBillXML.Elements
                        Where
                        oRecord.@GUID = sInvoiceItemGUID
                        ).FirstOrDefault
        End If

        Return oResult

    End Function

    ''' <summary>
    ''' Accepts words such as "yes", "Y" or "tick" in any case. A numeric string counts as True when
    ''' CLng rounds it to a positive whole number: "2" and "1.5" give True, while "0", "0.4" and
    ''' "-3" give False. Empty or unrecognised text gives False. A number too large for a Long
    ''' throws in CLng, is logged and also gives False.
    ''' </summary>
    Public Function ToBoolean(ByVal sStringValue As String) As Boolean

        Dim bResult As Boolean = False

        Try

            If String.IsNullOrEmpty(sStringValue) = False Then

                Select Case UCase(sStringValue)

                    Case "TRUE", "YES", "Y", "OK", "T", "POSITIVE", "TICK"

                        bResult = True

                    Case Else

                        If IsNumeric(sStringValue) Then

                            If CLng(sStringValue) > 0 Then

                                bResult = True

                            End If

                        End If

                End Select

            End If

        Catch ex As Exception
            _logger.Error(ex, Nothing)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Looks for any file with a .UK extension, in any case, directly in the Cloud folder under
    ''' ProgramData; subfolders are not searched. If the folder is missing, GetFiles throws, the
    ''' error is reported and the result stays False.
    ''' </summary>
    Public Function ConnectedToUKServer() As Boolean

        Dim bResult As Boolean = False
        Dim oDirectoryInfo As DirectoryInfo = New DirectoryInfo(Path.Combine(Environ("ProgramData"), "RenmeNia\Cloud"))

        Try

            For Each oFile As FileInfo In oDirectoryInfo.GetFiles()

                If UCase(Path.GetExtension(oFile.FullName.ToString())) = ".UK" Then

                    bResult = True
                    Exit For
                End If

            Next


        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' The result defaults to AU. The first file with a .UK or .US extension decides it, so a
    ''' folder holding both gives whichever GetFiles lists first. Any error, including a missing
    ''' folder, leaves AU.
    ''' </summary>
    Public Function ServerLocationFromDesktop() As WordbillServerLocation
        ' Attempt to infer the server location from the desktop files

        Dim Result As WordbillServerLocation = WordbillServerLocation.AU
        Dim oDirectoryInfo As DirectoryInfo = New DirectoryInfo(Path.Combine(Environ("ProgramData"), "RenmeNia\Cloud"))

        Try

            For Each oFile As FileInfo In oDirectoryInfo.GetFiles()

                If UCase(Path.GetExtension(oFile.FullName.ToString())) = ".UK" Then Result = WordbillServerLocation.UK : Exit For
                If UCase(Path.GetExtension(oFile.FullName.ToString())) = ".US" Then Result = WordbillServerLocation.US : Exit For

            Next

        Catch ex As Exception

            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, "LEAP", "")
        End Try

        Return Result

    End Function

End Module
