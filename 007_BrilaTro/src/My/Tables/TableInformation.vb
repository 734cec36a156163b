' Answers lookups about tables from a table list XML file that is cached in memory. Every public
' function first calls LoadList, which rereads the file only when nothing is cached or the file's
' last write time differs from the time recorded at the last load. When content development is
' enabled, LoadList also merges table files from a shadow Tables folder into the cache, replacing
' entries with the same TableId. Lookups compare child element text as plain strings, with flags
' having to equal "true" exactly. Errors are rethrown as BrilaTroException wrapping the original
' exception.
Namespace My.Tables
Module TableInformation

    Private ReadOnly _logger As ElriZa.Services.Logging.ILogger = ElriZa.Services.Logging.LoggerFactory.Create("TableInformation")

    ''' <summary>
    ''' The cached list is Nothing until the first successful LoadList and is reused while the file
    ''' time stays unchanged.
    ''' </summary>
    Private _ListXML As XElement
    Private Property ListXML() As XElement
        Get
            Return _ListXML
        End Get
        Set(ByVal value As XElement)
            _ListXML = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the list file's last write time from the last completed load. It is compared for
    ''' equality, so any change, whether earlier or later, triggers a reload.
    ''' </summary>
    Private _LastListChange As Date
    Private Property LastListChange() As Date
        Get
            Return _LastListChange
        End Get
        Set(ByVal value As Date)
            _LastListChange = value
        End Set
    End Property


    Function GetTableXMLFromTableList(ByVal sTableId As String) As XElement
        GetTableXMLFromTableList = Nothing
        Try
            If LoadList() = LEAPFunctionResult.Success Then
                ' Elements("TableId").Value gives the text of the first such child, or Nothing
                ' when the child is absent.
                Dim oResults = From oRecord In ListXML.Elements Where oRecord.Elements("TableId").Value = sTableId
                ' Exactly one match is required: no match, or a TableId listed twice, returns
                ' Nothing.
                If oResults.Count = 1 Then
                    GetTableXMLFromTableList = oResults.First
                End If
            End If
        Catch oEx As Exception
            ' Failures from LoadList, including a missing table list file, surface here wrapped in
            ' BrilaTroException with the original as the inner exception.
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try
    End Function
    Function IsSingleton(ByVal sTableId As String) As Boolean
        IsSingleton = False
        Try
            If LoadList() = LEAPFunctionResult.Success Then
                ' Takes the first record with this TableId. A missing Singleton element or any
                ' text other than lower-case true gives False.
                Dim oTable As XElement = ListXML.Elements.Where(Function(oRecord) oRecord.Elements("TableId").Value = sTableId).FirstOrDefault
                If Not IsNothing(oTable) Then
                    If oTable.Elements("Singleton").Value = "true" Then
                        IsSingleton = True
                    End If
                End If
            End If
        Catch oEx As Exception
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try
    End Function
    Public Function GetLegalRatesTableIdsFromTableList() As List(Of String)
        ' Return List of Rate Table Ids prompted from New Card window
        Dim oResults As List(Of String) = New List(Of String)()
        Try
            ' When the load does not report Success, an empty list is returned instead of an
            ' error.
            If LoadList() <> LEAPFunctionResult.Success Then
                Return oResults
            End If
            ' Collects, in list order, the TableId of every record whose LegalRates text is
            ' exactly true, including any merged shadow entries.
            oResults = (From oRecord In ListXML.Elements
                        Where oRecord.Elements("LegalRates").Value = "true"
                        Select oRecord.Elements("TableId").Value).ToList
        Catch oEx As Exception
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try
        Return oResults
    End Function

    Public Function GetApiTableIdsFromTableList() As List(Of String)
        ' Return List of Api Table Ids prompted from New Card window
        Dim oResults As List(Of String) = New List(Of String)()
        Try
            If LoadList() <> LEAPFunctionResult.Success Then
                Return oResults
            End If
            oResults = (From oRecord In ListXML.Elements
                        Where oRecord.Elements("APITable").Value = "true"
                        Select oRecord.Elements("TableId").Value).ToList
        Catch oEx As Exception
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try
        Return oResults
    End Function

    Public Function GetApiTableIdFromTableList(className As String) As String
        ' Returns Api Table id given classname specified
        GetApiTableIdFromTableList = Nothing
        Try
            If LoadList() <> LEAPFunctionResult.Success Then
                Exit Function
            End If
            ' Both conditions must hold. When several records match, the first TableId is
            ' returned, and when none match the result is Nothing.
            Dim tableId = (From oRecord In ListXML.Elements
                        Where oRecord.Elements("APITable").Value = "true" And oRecord.Attribute("ClassName").Value = className
                        Select oRecord.Elements("TableId").Value).FirstOrDefault()
            Return tableId
        Catch oEx As Exception
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try

    End Function
    Private Function LoadList() As LEAPFunctionResult
        LoadList = LEAPFunctionResult.Failure
        Dim oSourceXML As XElement
        Try
            ' On this fast path nothing is reread, so earlier shadow merges stay in the cache.
            ' Changes to shadow files alone are picked up only when the list file time changes or
            ' the cache is empty.
            If Not IsNothing(ListXML) Then
                If LastListChange = FilePaths.TableListXML.LastWriteTime Then
                    Return LEAPFunctionResult.Success
                End If
            End If
            ' A missing list file throws here; the exception is wrapped below and wrapped again by
            ' the calling lookup.
            If Not FilePaths.TableListXML.Exists Then
                Throw New System.IO.FileNotFoundException(String.Format("The LEAP Table List can not be found ({0})", FilePaths.TableListXML.FullName))
            End If
            If BrilaTro.Tools.XML.XML.LoadXMLFile(ListXML, FilePaths.TableListXML.FullName, False, 5, True) = LEAPFunctionResult.Failure Then
                Throw New BrilaTroException("Unable to load the Table List file")
            End If
            If AutomationSettings.ContentDevelopmentEnabled Then
                ' Refresh is needed because DirectoryInfo keeps the Exists value from its first
                ' read.
                DirectoryPaths.Shadow.Refresh()
                If DirectoryPaths.Shadow.Exists Then
                    If IO.Directory.Exists(CombinePath(DirectoryPaths.Shadow.FullName, "Tables")) Then
                        ' Only files whose extension is .xml, in any letter case, are merged.
                        For Each sTableXMLFile In IO.Directory.GetFiles(CombinePath(DirectoryPaths.Shadow.FullName, "Tables")).Where(Function(oRecord) LCase(IO.Path.GetExtension(oRecord)) = ".xml").ToList
                            Try
                                Dim oShadowTableXML As XElement = Nothing
                                If BrilaTro.Tools.XML.XML.LoadXMLFile(oShadowTableXML, sTableXMLFile, False, 5, True) <> LEAPFunctionResult.Success Then
                                    Continue For
                                End If
                                ' A shadow table must have a DeleteCode of exactly 0; a missing
                                ' element or any other code skips the file.
                                If IsNothing(oShadowTableXML.Elements("DeleteCode").FirstOrDefault) OrElse oShadowTableXML.Elements("DeleteCode").FirstOrDefault.Value <> "0" Then
                                    Continue For ' don't process if table is deleted
                                End If
                                ' Rebuilds the record in the table list's shape, forcing Version
                                ' to 0 as both an attribute and an element. Any child absent from
                                ' the shadow file becomes an empty element. A missing ClassName or
                                ' JsFile attribute throws, and the inner catch then skips only
                                ' this file.
                                Dim oNewTable As New XElement("Table")
                                oNewTable.Add(New XAttribute("Version", "0")) '  indicate this is the original Table List version
                                oNewTable.Add(New XAttribute("ClassName", oShadowTableXML.Attributes("ClassName").FirstOrDefault.Value))
                                oNewTable.Add(New XAttribute("JsFile", oShadowTableXML.Attributes("JsFile").FirstOrDefault.Value))
                                oNewTable.Add(New XElement("TableId", oShadowTableXML.Elements("TableId").Value))
                                oNewTable.Add(New XElement("Name", oShadowTableXML.Elements("Name").Value))
                                oNewTable.Add(New XElement("DocName", oShadowTableXML.Elements("DocName").Value))
                                oNewTable.Add(New XElement("JSName", oShadowTableXML.Elements("JSName").Value))
                                oNewTable.Add(New XElement("BasedOnCard", oShadowTableXML.Elements("BasedOnCard").Value))
                                oNewTable.Add(New XElement("LegalRates", oShadowTableXML.Elements("LegalRates").Value))
                                oNewTable.Add(New XElement("Singleton", oShadowTableXML.Elements("Singleton").Value))
                                oNewTable.Add(New XElement("ContentApp", oShadowTableXML.Elements("ContentApp").Value))
                                oNewTable.Add(New XElement("DeleteCode", oShadowTableXML.Elements("DeleteCode").Value))
                                oNewTable.Add(New XElement("DeleteDescription", oShadowTableXML.Elements("DeleteDescription").Value))
                                oNewTable.Add(New XElement("JSCalc", oShadowTableXML.Elements("JSCalc").Value))
                                oNewTable.Add(New XElement("Version", "0"))
                                oNewTable.Add(New XElement("APITable", oShadowTableXML.Elements("APITable").Value))
                                oNewTable.Add(New XElement("TableType", oShadowTableXML.Elements("TableType").Value))
                                oNewTable.Add(New XElement("ApiSchema", oShadowTableXML.Elements("ApiSchema").Value))
                                oSourceXML = New XElement(oNewTable)
                                Dim oExistingTableNode As XElement
                                ' The shadow record replaces the first cached record with the same
                                ' TableId and is appended at the end. A TableId not yet in the
                                ' list is simply added.
                                oExistingTableNode = (From oRecord In ListXML.Elements Where oRecord.Elements("TableId").Value = oShadowTableXML.Elements("TableId").Value).FirstOrDefault
                                If Not IsNothing(oExistingTableNode) Then
                                    oExistingTableNode.Remove()
                                End If
                                ListXML.Add(oSourceXML)
                            Catch oEx As Exception
                                ' Per-file failures are logged, and the loop moves on to the next
                                ' file.
                                _logger.Error(oEx, Nothing)
                            End Try
                        Next
                    End If
                End If
            End If
            ' The time is stored only after a full pass, so a load that throws keeps the old time
            ' and the next call tries again.
            LastListChange = FilePaths.TableListXML.LastWriteTime
            LoadList = LEAPFunctionResult.Success
        Catch oEx As Exception
            Throw New BrilaTroException(oEx.Message, oEx)
        End Try
    End Function
End Module
End Namespace
