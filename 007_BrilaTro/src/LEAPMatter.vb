Imports System.IO
Imports ElriZa.Services.Logging
Imports ElriZa.Services.Utils

''' <summary>
''' Wraps one matter XML file. Its critical dates are built once, in the constructor.
''' </summary>
Friend Class LEAPMatter : Implements IDisposable

#Region " Constants "

#End Region

#Region " Private Variables "
    ReadOnly _logger As ILogger = LoggerFactory.create("LEAPMatter")
#End Region

#Region " Properties "

    Public Property CriticalDates As New List(Of LEAPCriticalDate)

    ''' <summary>
    ''' Parsed from Version/RecordId on every call. Throws if that element is missing or is not
    ''' a valid GUID.
    ''' </summary>
    Public ReadOnly Property GlobalId As Guid
        Get
            Return New Guid(MatterXML.Elements("Version").Elements("RecordId").Value)
        End Get
    End Property

    Public ReadOnly Property FileNumber As String
        Get
            Return MatterXML.Elements("File").Elements("Number").Value
        End Get
    End Property

    Public Property MatterFile As FileInfo

    Private Property MatterXML As XElement
#End Region

#Region " Private Sub & Functions "
    Public Sub New(oFile As FileInfo)

        MatterFile = oFile

        ' Fails construction outright, so every instance has loaded MatterXML.
        If BrilaTro.Tools.XML.XML.LoadXMLFile(MatterXML, MatterFile.FullName, True, 5, True) <> LEAPFunctionResult.Success Then
            Throw New BrilaTroInvalidArgumentException("Unable to read Matter XML file")
        End If

        'Get the Critical Dates
        For Each xLine In MatterXML.Elements("CriticalDates").Elements
            CriticalDates.Add(New LEAPCriticalDate(Me, xLine))
        Next

    End Sub

#End Region

#Region " Synchronise with Outlook "

    ''' <summary>
    ''' Records in the sync XML are matched on the RecordId attribute against the matter's RecordId
    ''' text (as written) or GlobalId.ToString.
    ''' Errors are logged and shown to the user, never rethrown.
    ''' </summary>
    Public Sub SynchroniseCriticalDates(Optional oSyncXML As XElement = Nothing)
        Try
            'Make Sure we have an instance of Outlook running
            If IsNothing(OfficeApplications.Outlook.Outlook.OutlookApplication) Then Throw New BrilaTroInvalidArgumentException("Unable to Synchronise Critical dates becuase we don't have a session of Outlook to work with")
            'Check to see if we were passed the "cached XML"
            If IsNothing(oSyncXML) Then
                oSyncXML = OfficeApplications.Outlook.CriticalDateSync.OutlookCriticalDateSync.LoadSyncXML()
                If IsNothing(oSyncXML) Then Throw New BrilaTroInvalidArgumentException("Unable to load the Critical Date Synchronise XML")
            End If
            'Now lets find this Matters record in the sync xml
            Dim xMatter As XElement = oSyncXML.Elements.Where(Function(oRecord) oRecord.@RecordId = GlobalId.ToString OrElse oRecord.@RecordId = MatterXML.Elements("Version").Elements("RecordId").Value).FirstOrDefault
            If Not IsNothing(xMatter) Then
                'Found the record, so get rid of it - don't forget we'll add it on the way out
                xMatter.Remove()
                'Use the date time to check if we need to do anyhing
                If Not String.IsNullOrEmpty(xMatter.@LastModified) Then
                    ' LastModified is written in UTC "u" form, which parses back to local
                    ' time. It is compared against the local LastWriteTime at whole-second
                    ' resolution.
                    Dim dLastSync As Date = Date.Parse(xMatter.@LastModified)
                    Dim dLastUpdate As Date = MatterFile.LastWriteTime()
                    _logger.Debug(String.Format("Last Sync: {0}; Last Update: {1}", dLastSync, dLastUpdate))
                    ' Equal to the second means the matter file has not changed since the last
                    ' sync.
                    If DateDiff(DateInterval.Second, dLastSync, dLastUpdate) = 0 Then
                        oSyncXML.Add(xMatter)
                        Exit Sub
                    End If
                End If
            End If

            For Each oCriticalDate In CriticalDates
                ' xMatter is Nothing when this matter has no earlier sync record.
                oCriticalDate.SchroniseWithOutlook(xMatter)
            Next

            'Then lets add this record back into the sync List

            oSyncXML.Add(ToCriticalDateSyncXML())
            'Don't forget to save!
            BrilaTro.Tools.XML.XML.SaveXML(My.FilePaths.FilePaths.CriticalDateSyncXML.FullName, oSyncXML)
        Catch ex As Exception
            _logger.Error(ex, Nothing)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName, "")
        End Try
    End Sub

    Private Function ToCriticalDateSyncXML() As XElement
        Dim xReturn As New XElement("Matter")
        xReturn.Add(String.Empty)
        Dim xXMLSection As XElement = New XElement(xReturn)
        xXMLSection.@RecordId = MatterXML.Elements("Version").Elements("RecordId").Value
        xXMLSection.@LastModified = MatterFile.LastWriteTime.ToUniversalTime.ToString("u")


        'Now the Critical Dates
        For Each oCriticalDate In CriticalDates
            If Not String.IsNullOrEmpty(oCriticalDate.OutlookEntryId) Then
                xXMLSection.Add(oCriticalDate.ToSyncXML)
            End If
        Next

        Return xXMLSection
    End Function

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are held, so disposing only sets the flag.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region


End Class
