' Maps each file the application reads or writes to a FileInfo by joining a base folder taken from
' DirectoryPaths with a fixed file name or one built from an ID, GUID or caller-supplied name.
' Most properties build a new FileInfo on every read and touch no disk, so the folder references
' in DirectoryPaths must already be set before they are used. Some properties do more than build a
' path: MailingsXML and LeapProcessMonitorPath first ensure a folder exists, TableXML probes the
' disk for a shadow copy, and CardTableID reads TableList.xml. Several properties return Nothing
' when their base folder is unset, while the rest read FullName directly. TableXML and CardTableID
' log and show errors instead of throwing them.
Imports System.IO
Imports System.Security.Principal
Imports System.Xml.Linq
Imports BrilaTro.Business
Imports BrilaTro.My.DirectoryPaths
Imports BrilaTro.Tools
Imports BrilaTro.Tools.FileSystem
Imports BrilaTro.Tools.XML
Imports ElriZa.Services
Imports ElriZa.Services.Logging

Namespace My.FilePaths

    Public Module FilePaths
        ''' <summary>
        ''' Used only by the catch blocks of TableXML and CardTableID, which log an error here
        ''' before showing it to the user.
        ''' </summary>
        Private ReadOnly _logger As ILogger = LoggerFactory.Create("FilePaths")

#Region "Files"

        Public ReadOnly Property AutomationOutputFileNamePath As FileInfo
            Get
                ' The name is built by FileSystem.ConstructFileName from the base "DocToLeap", the
                ' ".xml" extension and the DateTime suffix option, inside the Office2LEAP_Request
                ' folder, so callers should keep the returned FileInfo rather than read the
                ' property again.
                Return New FileInfo(FileSystem.ConstructFileName(DirectoryPaths.Office2LEAP_Request.FullName, "DocToLeap", ".xml", FileSystem.FileNameSuffix.DateTime))
            End Get
        End Property

        Public ReadOnly Property AutomationEventsXML As FileInfo
            Get
                Dim sFileName As String = CombinePath(DirectoryPaths.AutomationEventLog.FullName, "AutomationEvents.xml")
                Return New FileInfo(sFileName)
            End Get
        End Property

        Public ReadOnly Property AutomationEventsXMLToday As FileInfo
            Get
                ' This is the only property here that fills in a missing folder reference itself:
                ' when AutomationEventLog is Nothing it calls RefreshPathReferences(False) before
                ' reading FullName.
                If DirectoryPaths.AutomationEventLog Is Nothing Then DirectoryPaths.RefreshPathReferences(False)
                ' The "yyyyMMdd" format puts an eight-digit date between "AutomationEvents" and
                ' ".xml", so each calendar day gets its own file next to the undated
                ' AutomationEvents.xml.
                Dim sFileName As String = FileIO.FileSystem.CombinePath(DirectoryPaths.AutomationEventLog.FullName, "AutomationEvents" & Today.ToString("yyyyMMdd") & ".xml")
                Return New FileInfo(sFileName)
            End Get
        End Property

        Public ReadOnly Property AutomationSettingsXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Settings.FullName, "AutomationSettings.xml"))
            End Get
        End Property

        Public ReadOnly Property AnalyticsConfigXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.AutomationExtras.FullName, "AnalyticsConfig.xml"))
            End Get
        End Property

        Public ReadOnly Property OutlookExceptionsXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.AutomationExtras.FullName, "OutlookExceptions.xml"))
            End Get
        End Property

        Public ReadOnly Property LeapProcessMonitorPath As FileInfo
            Get
                ' The combined path is passed to DirectoryPaths.EnsureDirectoryExists, and the
                ' FullName of the folder it returns is wrapped in a FileInfo.
                Return New FileInfo(DirectoryPaths.EnsureDirectoryExists(CombinePath(DirectoryPaths.ProgramData.FullName, "Extras\\LEAPProcMon")).FullName)
            End Get
        End Property

#Region "CDE"

        Public ReadOnly Property CalculationXML(sCalculationId As String) As FileInfo
            Get
                ' The calculation ID becomes the whole file name, so ID "calc7" maps to calc7.xml
                ' in the Calculations folder.
                Return New FileInfo(CombinePath(DirectoryPaths.Calculations.FullName, $"{sCalculationId}.xml"))
            End Get
        End Property

        Public ReadOnly Property CardListXML(sMatterID As String) As FileInfo
            Get
                ' The matter list files all sit in the Matters folder and differ only by suffix:
                ' matter "M1" gives M1_CardList.xml here, M1_DocList.xml from DocListXML and
                ' M1_TaskList.xml from TaskListXML.
                Return New FileInfo(CombinePath(DirectoryPaths.Matters.FullName, $"{sMatterID}_CardList.xml"))
            End Get
        End Property

        Public ReadOnly Property CardXML(sCardId As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Cards.FullName, $"{sCardId}.xml"))
            End Get
        End Property

        Public ReadOnly Property ContainerListXML As FileInfo
            Get
                ' The relative part holds two subfolders, so the file sits two levels below
                ' UserInstance, at Data\Containers.
                Return New FileInfo(CombinePath(DirectoryPaths.UserInstance.FullName, "Data\Containers\ContainerList.xml"))
            End Get
        End Property

        Public ReadOnly Property CriticalDateSyncXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Settings.FullName, "CriticalDateSync.xml"))
            End Get
        End Property

        Public ReadOnly Property Dbgview As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProgramData.FullName, "Extras\Tools\Dbgview.exe"))
            End Get
        End Property

        Public ReadOnly Property DNSConfigXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProgramData.FullName, "DNSConfig.xml"))
            End Get
        End Property

        Public ReadOnly Property DocListXML(sMatterID As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Matters.FullName, $"{sMatterID}_DocList.xml"))
            End Get
        End Property

        Public ReadOnly Property DocumentXML(sDocumentID As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Documents.FullName, $"{sDocumentID}.xml"))
            End Get
        End Property

        Public ReadOnly Property ExcelXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProgramData_CDE.FullName, "Excel.xml"))
            End Get
        End Property

        Public ReadOnly Property FirmInfoXML As FileInfo
            Get
                Dim sFileName As String = CombinePath(DirectoryPaths.UserInstance.FullName, "Data\Admin\Firm.xml")
                Return New FileInfo(sFileName)
            End Get
        End Property

        Public ReadOnly Property FrontEndReceived(sFileName As String) As FileInfo
            Get
                ' The extension of the given name is stripped before ".received" is added, so
                ' "reply.xml" and "reply" both map to reply.received in the LEAP2Office_Response
                ' folder.
                Return New FileInfo(CombinePath(DirectoryPaths.LEAP2Office_Response.FullName.ToString, Path.GetFileNameWithoutExtension(sFileName) & ".received"))
            End Get
        End Property

        Public ReadOnly Property FrontEndResponse(sFileName As String) As FileInfo
            Get
                ' Unlike FrontEndReceived, the name is not stripped: ".xml" is appended to
                ' whatever is passed, so "reply" gives reply.xml and "reply.xml" gives
                ' reply.xml.xml.
                Return New FileInfo(CombinePath(DirectoryPaths.LEAP2Office_Response.FullName.ToString, sFileName & ".xml"))
            End Get
        End Property

        Public ReadOnly Property ImageResDLL As FileInfo
            Get
                Return New FileInfo(FileIO.FileSystem.CombinePath(DirectoryPaths.System32.FullName, "imageres.dll"))
            End Get
        End Property

        Public ReadOnly Property Last As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.NetClient.FullName, "Last.dat"))
            End Get
        End Property

        Public ReadOnly Property LEAPXPFieldNameChangesTXT(sDocumentID As String) As FileInfo
            Get
                ' The document ID is put directly in front of the fixed name with no separator, so
                ' ID "42" gives 42LEAPXPFieldNameChanges.txt in the CDEUser folder.
                Return New FileInfo(CombinePath(DirectoryPaths.CDEUser.FullName, $"{sDocumentID}LEAPXPFieldNameChanges.txt"))
            End Get
        End Property

        Public ReadOnly Property MailingsXML As FileInfo
            Get
                ' The Mailings folder is made sure to exist before the file name is joined to it,
                ' so a caller can write to the file at once.
                Return New FileInfo(CombinePath(DirectoryPaths.EnsureDirectoryExists(DirectoryPaths.Mailings.FullName).FullName, "BrilaTro_Mailing.xml"))
            End Get
        End Property

        Public ReadOnly Property MatterListXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Matters.FullName, "MatterList.xml"))
            End Get
        End Property

        Public ReadOnly Property MatterXML(oMatterGlobalID As Guid) As FileInfo
            Get
                ' Guid.ToString with no format gives the hyphenated 36-character form, and that
                ' string is the file name stem, as in StaffXML and PersonXML.
                Return New FileInfo(CombinePath(DirectoryPaths.Matters.FullName, $"{oMatterGlobalID.ToString}.xml"))
            End Get
        End Property

        Public ReadOnly Property MatterJSON(oMatterGlobalID As Guid) As FileInfo
            Get
                ' Matter JSON files go in a JSON subfolder under CDEUser, not in the Matters
                ' folder that MatterXML uses.
                Return New FileInfo(CombinePath(DirectoryPaths.CDEUser.FullName, $"JSON\{oMatterGlobalID.ToString}.json"))
            End Get
        End Property

        Public ReadOnly Property FirmJSON As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.CDEUser.FullName, $"JSON\firm.json"))
            End Get
        End Property

        ''' <summary>
        ''' Needs a Code_Document element in oXml; if it is missing, reading Value throws. Document
        ''' ID 123 gives MacroFields\QuabeTix123.txt under the LEAP2Office folder.
        ''' </summary>
        Public ReadOnly Property MacroFieldsFilename(oXml As XElement, Optional oSource As LEAPSource = LEAPSource.NordeDor) As FileInfo
            Get
                ' XElement.Element returns Nothing when the child is missing, and reading Value on
                ' that is what throws.
                Dim sDocID As String = oXml.Element("Code_Document").Value
                If sDocID?.ToString Is Nothing Then Return Nothing
                Return New FileInfo(CombinePath(DirectoryPaths.LEAP2Office.FullName, $"MacroFields\QuabeTix{sDocID}") & ".txt")
            End Get
        End Property

        Public ReadOnly Property MergeFile(sGUID As String) As FileInfo
            Get
                ' Returns Nothing when the Fields folder reference is unset, so callers must check
                ' the result before using it.
                If DirectoryPaths.Fields Is Nothing Then Return Nothing
                Return New FileInfo(CombinePath(DirectoryPaths.Fields.FullName, $"AlbeRels{sGUID}.dat"))
            End Get
        End Property

        Public ReadOnly Property MergeFileX(sGUID As String) As FileInfo
            Get
                ' Same name pattern as MergeFile with an X before the extension, but in the
                ' CDEUser folder and with no check for an unset folder: GUID "ab" gives
                ' AlbeRelsabX.dat.
                Return New FileInfo(CombinePath(DirectoryPaths.CDEUser.FullName, $"AlbeRels{sGUID}X.dat"))
            End Get
        End Property

        Public ReadOnly Property OutlookOpenXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.CDEUser.FullName, "OutlookOpen.xml"))
            End Get
        End Property

        Public ReadOnly Property OutlookXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProgramData_CDE.FullName, "Outlook.xml"))
            End Get
        End Property

        Public ReadOnly Property PersonListXML(sCardID As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Cards.FullName, $"{sCardID}_PersonList.xml"))
            End Get
        End Property

        Public ReadOnly Property PersonXML(oPersonID As Guid) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Persons.FullName, $"{oPersonID.ToString}.xml"))
            End Get
        End Property

        Public ReadOnly Property CloudPrefsXML As FileInfo
            Get
                ' Returns Nothing when no Prefs folder is set, instead of failing on FullName.
                If DirectoryPaths.Prefs Is Nothing Then Return Nothing
                Return New FileInfo(CombinePath(DirectoryPaths.Prefs.FullName, "Cloud.xml"))
            End Get
        End Property

        Public ReadOnly Property ProductIcon As FileInfo
            Get
                ' ProductIcon returns Nothing when no ProductVariant folder is set;
                ' ProductSplashScreen and ProductVariantXML read the same folder without this
                ' check.
                If DirectoryPaths.ProductVariant Is Nothing Then Return Nothing
                Return New FileInfo(CombinePath(DirectoryPaths.ProductVariant.FullName, "Window.ico"))
            End Get
        End Property

        Public ReadOnly Property ProductSplashScreen As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProductVariant.FullName, "Splash.png"))
            End Get
        End Property

        Public ReadOnly Property ProductVariantXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProductVariant.FullName, "ProductVariant.xml"))
            End Get
        End Property

        Public ReadOnly Property RedemptionDLL As FileInfo
            Get
                Return New FileInfo(FileIO.FileSystem.CombinePath(DirectoryPaths.ProgramData.FullName, "Extras\Redemption\LEAPRedemption.dll"))
            End Get
        End Property

        Public ReadOnly Property Regsvr32 As FileInfo
            Get
                Return New FileInfo(FileIO.FileSystem.CombinePath(DirectoryPaths.System32.FullName, "regsvr32.exe"))
            End Get
        End Property

        Public ReadOnly Property RequestXML(sGUID As String, Optional bDebug As Boolean = False) As FileInfo
            Get
                ' The debug flag only switches the folder between RequestDebug and Request; the
                ' {GUID}.xml name is the same in both. ResponseXML follows the same rule with
                ' ResponseDebug and Response.
                If bDebug Then Return New FileInfo(CombinePath(DirectoryPaths.RequestDebug.FullName, $"{sGUID}.xml"))
                Return New FileInfo(CombinePath(DirectoryPaths.Request.FullName, $"{sGUID}.xml"))
            End Get
        End Property

        Public ReadOnly Property ResponseXML(sGUID As String, Optional bDebug As Boolean = False) As FileInfo
            Get
                If bDebug Then Return New FileInfo(CombinePath(DirectoryPaths.ResponseDebug.FullName, $"{sGUID}.xml"))
                Return New FileInfo(CombinePath(DirectoryPaths.Response.FullName, $"{sGUID}.xml"))
            End Get
        End Property

        Public ReadOnly Property SearchXML(sSearchID As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Search.FullName, $"{sSearchID}.xml"))
            End Get
        End Property

        Public ReadOnly Property StaffXML(oStaffGUID As Guid) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Staff.FullName, $"{oStaffGUID.ToString}.xml"))
            End Get
        End Property

        Public ReadOnly Property StaffListXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Staff.FullName, "StaffList.xml"))
            End Get
        End Property

        Public ReadOnly Property TableXML(sTableID As String) As FileInfo
            Get
                ' The normal Tables path is computed first and is the fallback for every exit:
                ' content development off, no shadow folder, no shadow file, or an exception.
                Dim fiRet As FileInfo = New FileInfo(CombinePath(DirectoryPaths.Tables.FullName, $"{sTableID}.xml"))
                Try
                    If Not AutomationSettings.ContentDevelopmentEnabled Then Exit Try
                    ' DirectoryInfo caches its Exists value, so Refresh is needed for the next
                    ' line to see a shadow folder created after the reference was made.
                    DirectoryPaths.Shadow.Refresh()
                    If Not DirectoryPaths.Shadow.Exists Then Exit Try
                    ' The shadow copy sits in a Tables subfolder of Shadow; for table "17",
                    ' Shadow\Tables\17.xml is returned when it exists, otherwise Tables\17.xml.
                    Dim fiShadow As New FileInfo(CombinePath(DirectoryPaths.Shadow.FullName, $"Tables\{sTableID}.xml"))
                    If Not fiShadow.Exists Then Return fiRet
                    Return fiShadow
                Catch ex As Exception
                    ' Errors are logged and shown to the user, then execution drops through to
                    ' return the normal Tables path, so the caller always gets a FileInfo.
                    _logger.Error(ex, Nothing)
                    Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
                End Try
                Return fiRet
            End Get
        End Property

        ''' <summary>
        ''' Read by CardTableID at its start; when it holds a non-empty name, that name is returned
        ''' before any other step.
        ''' </summary>
        Private Property m_sCardTableName As String = Nothing

        Public ReadOnly Property CardTableID As String
            Get
                ' Stays Nothing on every path that does not reach the lookup, so a load failure or
                ' a caught exception yields Nothing.
                Dim sRet As String = Nothing
                Dim oTableList As XElement = Nothing
                Try
                    ' If table is in cache, exit out
                    If Not String.IsNullOrEmpty(m_sCardTableName) Then Return m_sCardTableName

                    ' Option to use static ID of 2 for Australia
                    If AutomationSettings.LEAPServerLocation = ServerLocation.AU Then
                        ' For the AU server location the ID "2" is returned without opening
                        ' TableList.xml.
                        Return "2"
                    End If

                    ' Load tablelist
                    If XML.LoadXMLFile(oTableList, TableListXML.FullName, True, 5, True) = LEAPFunctionResult.Failure Then Exit Property
                    ' Picks the first Table element whose JSName is "Card" and returns its TableId
                    ' text; a Table with JSName Card and TableId 9 gives "9". If no such Table
                    ' exists, FirstOrDefault gives Nothing, the member access throws, and the
                    ' catch block below runs.
                    sRet = oTableList.Elements("Table").ToList.Where(Function(oRecord) oRecord.Elements("JSName").Value = "Card").FirstOrDefault.Elements("TableId").Value
                Catch ex As Exception
                    _logger.Error(ex, Nothing)
                    ' After logging, the user sees the error dialog and the property returns
                    ' Nothing rather than propagating the exception.
                    Utils.ErrorHandlerUtils.ShowUnexpectedError(ex, AutomationSettings.ApplicationName, "")
                End Try
                Return sRet
            End Get
        End Property

        Public ReadOnly Property TaskListXML(sMatterID As String) As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.Matters.FullName, $"{sMatterID}_TaskList.xml"))
            End Get
        End Property

        Public ReadOnly Property Template(sFileName As String) As FileInfo
            Get
                ' The name is used exactly as given, extension included, under the Templates
                ' folder.
                Return New FileInfo(CombinePath(DirectoryPaths.Templates.FullName, sFileName))
            End Get
        End Property

        Public ReadOnly Property UserListXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.LocalAppData.FullName, "Userlist.xml"))
            End Get
        End Property

        Public ReadOnly Property TableListXML As FileInfo
            Get
                ' The table list shares the Tables folder with the per-table files from TableXML
                ' and is the file CardTableID loads.
                Return New FileInfo(CombinePath(DirectoryPaths.Tables.FullName, "TableList.xml"))
            End Get
        End Property


        Public ReadOnly Property Version As FileInfo
            Get
                Return New FileInfo(FileIO.FileSystem.CombinePath(DirectoryPaths.Application.FullName, "Version.xml"))
            End Get
        End Property

        ''' <summary>
        ''' Returns the filepath to get the template version for a specific templateID
        ''' </summary>
        Public ReadOnly Property WordTemplateXML(sTemplateId As String) As FileInfo
            Get
                ' Stored in the WordTemplates folder next to WordTemplateVersionList.xml, named by
                ' the template ID alone.
                Dim sFileName As String = CombinePath(DirectoryPaths.WordTemplates.FullName, $"{sTemplateId}.xml")
                Return New FileInfo(sFileName)
            End Get
        End Property

        Public ReadOnly Property WordTemplateVersionListXML As FileInfo
            Get
                Dim sFileName As String = FileIO.FileSystem.CombinePath(DirectoryPaths.WordTemplates.FullName, "WordTemplateVersionList.xml")
                Return New FileInfo(sFileName)
            End Get
        End Property

        Public ReadOnly Property WordXML As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.ProgramData_CDE.FullName, "Word.xml"))
            End Get
        End Property

        Public ReadOnly Property DuplicatedTemplate(oOriginalFile As FileInfo) As FileInfo
            Get
                ' A new GUID is drawn on every read, so each call names a different file; the
                ' original extension is kept, so "letter.dotx" becomes a GUID name ending in
                ' .dotx. Callers must keep the returned FileInfo to find the copy again.
                Return New FileInfo(CombinePath(DirectoryPaths.DuplicateTemplates.FullName, Guid.NewGuid.ToString & oOriginalFile.Extension))
            End Get
        End Property

        Public ReadOnly Property HiddenFields As FileInfo
            Get
                Return New FileInfo(CombinePath(DirectoryPaths.AutomationExtras.FullName, "HiddenFields.xml"))
            End Get
        End Property

        Public ReadOnly Property FeatureListXML As FileInfo
            Get
                ' The relative part includes a Preferences subfolder, so the file lives under
                ' UserInstance\Preferences.
                Return New FileInfo(CombinePath(DirectoryPaths.UserInstance.FullName, "Preferences\FeatureList.xml"))
            End Get
        End Property

        Public ReadOnly Property Leap2OfficeRequestPath(fileName As String) As FileInfo
            Get
                ' ".xml" is always appended to the given name inside the LEAP2Office_Request
                ' folder, so callers pass the name without an extension.
                Return New FileInfo(CombinePath(DirectoryPaths.LEAP2Office_Request.FullName.ToString, $"{fileName}.xml"))
            End Get
        End Property
#End Region


#End Region

    End Module
End Namespace
