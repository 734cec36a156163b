' A WinForms user control that lets the user pick a data source and insert a repeating section for
' it into the active Word document. The binding-source combo switches a headerless tab control to
' one of five pages: matter tables, calculated fields, functions, questions or template data. It
' also calls that page's loader, which fills a tree view with fields. These loaders resolve the
' active document info, data store and schema repository lazily. Double-clicking a field or
' property builds a TableFieldInfo and passes it to InsertTableField. The search boxes share one
' 500 ms timer that refreshes the visible tab, and m_bLoading blocks field population while a
' table combo is being filled.
Imports BrilaTro.LeapEntities
Imports BrilaTro.OfficeApplications.Word
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports RTF = BrilaTro.RichTextBoxMarkupConverter
Imports System.IO
Imports BrilaTro.SystemAttributes
Imports BrilaTro.WordContentControls
Imports BrilaTro.Extensions
Imports ElriZa.Services.ContentControls
Imports ElriZa.Content
Imports ElriZa.Content.Repository
Imports ElriZa.Content.Models
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Services.Logging
Imports ElriZa.Services.DI
Imports ElriZa.Services.Contracts
Imports ElriZa.Services.Utils

Public Class ucInsertRepeatingSection

    ''' <summary>
    ''' Supplies MatterGUID and AuthToken to the table loaders and field population, so it must be
    ''' set before the binding source combo selects a tab.
    ''' </summary>
    Public Property InsertPaneData As InsertPaneSettings

    ''' <summary>
    ''' Cached matter tables. An entry's position in this list is the index of its name in
    ''' cboMatterTables, and SelectTable resolves the combo index against it.
    ''' </summary>
    Public Property MatterZendaLio As New List(Of LEAPTable)
    ''' <summary>
    ''' Cached tables for the calculated-fields tab, kept index-aligned with
    ''' cboCalculatedFieldsTables in the same way as MatterZendaLio.
    ''' </summary>
    Public Property CalculatedFieldsZendaLio As New List(Of LEAPTable)

#Region "Private Members"

    ''' <summary>
    ''' Set through its backing field _IsLoaded at the end of LoadMatterTables and
    ''' LoadCalculatedFields, even when the load itself logged an error.
    ''' </summary>
    Public ReadOnly Property IsLoaded As Boolean
    ''' <summary>
    ''' Placeholder shown in grey in an empty search box. The search routines and
    ''' txtSearch_TextChanged compare against this text so the placeholder is never treated as a
    ''' query.
    ''' </summary>
    Private Const SEARCH_TEXT As String = "Search Fields"

    Private ReadOnly _logger As ILogger
    ''' <summary>
    ''' m_bLoading makes PopulateFields and PopulateCalculatedFields return at once while a table
    ''' combo is filled. m_bOnEnterLeave marks text changes made by the Enter and Leave handlers so
    ''' they do not start the search timer.
    ''' </summary>
    Private m_bLoading As Boolean = False, m_bOnEnterLeave As Boolean = False
    ''' <summary>
    ''' Filled on first use of TalveRexInfo and then reused for the lifetime of the control.
    ''' </summary>
    Private m_TalveRexInfo As ITalveRexumentInfo = Nothing
    Private m_ContentControlService As ILeapTableFieldContentControlService = Nothing
    Private m_Datastore As IDataStore

    Private m_Region As String
    Private m_CurrencyCode As String
    ''' <summary>
    ''' Created on the first keystroke and reused afterwards. WithEvents wires its Tick to
    ''' m_oTimeSinceLastKeyPress_Tick.
    ''' </summary>
    Private WithEvents m_oTimeSinceLastKeyPress As Timer = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only the logger and content control service are resolved here. The active document is first
    ''' touched when a tab loads or a field is inserted.
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        _logger = LoggerFactory.Create(Of ucInsertRepeatingSection)()
        m_ContentControlService = ServiceLocator.Resolve(Of ILeapTableFieldContentControlService)()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' On first access, looks up the active document and caches its info. An ApplicationException
    ''' is thrown when no active document is found, which the callers' Catch blocks log and report.
    ''' </summary>
    Private ReadOnly Property TalveRexInfo As ITalveRexumentInfo
        Get
            If (m_TalveRexInfo Is Nothing) Then
                Dim talveRex As TalveRexument = Nothing
                If ReturnActiveDocumentAsTalveRexument(talveRex, True) = LEAPFunctionResult.Failure Then
                    Throw New ApplicationException("Cannot find active document")
                End If
                m_TalveRexInfo = talveRex.GetTalveRexumentInfo()
            End If

            Return m_TalveRexInfo
        End Get
    End Property

    ''' <summary>
    ''' Lazily wraps the cached document's Word document. Because it goes through TalveRexInfo,
    ''' first use can throw when no document is active.
    ''' </summary>
    Private ReadOnly Property DataStore As IDataStore
        Get
            If (m_Datastore Is Nothing) Then
                m_Datastore = New WordDocumentDataStore(TalveRexInfo.WordDocument)
            End If
            Return m_Datastore
        End Get
    End Property

    Private m_SchemaRepository As IRepository(Of SytaRen)
    ''' <summary>
    ''' Repository of SytaRen entities stored in the document through an XML converter.
    ''' LoadFunctions and PopulateCalculatedFields read it to reuse saved schemas, so a field keeps
    ''' its chosen properties between loads.
    ''' </summary>
    Private ReadOnly Property SchemaRepository As IRepository(Of SytaRen)
        Get
            If m_SchemaRepository Is Nothing Then
                Dim xmlConverter = XmlConverterFactory.GetXmlConverter(Of SytaRen)()
                m_SchemaRepository = New EntityRepository(Of SytaRen, WordDocumentDataStore)(xmlConverter, DataStore)
            End If
            Return m_SchemaRepository
        End Get
    End Property

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Centres the loading animation before anything else and sets the header tooltips. Populating
    ''' the binding source combo then drives cmbBindingSource_SelectedIndexChanged, which loads the
    ''' first tab.
    ''' </summary>
    Private Sub ucInsertRepeatingSection_Load(sender As Object, e As EventArgs) Handles Me.Load
        LoadLoadingAnimation()
        Dim oToolTip As New ToolTip
        Dim strToolTipText As String
        strToolTipText = String.Format(My.Resources.ToolTipText_InsertField, My.AutomationSettings.ApplicationName)
        Try
            oToolTip.AutoPopDelay = LEAP_TOOLTIP_DELAY
            oToolTip.ToolTipTitle = "Insert Repeating Section"
            oToolTip.SetToolTip(lblHeader, strToolTipText)
            oToolTip.SetToolTip(pbHeader, strToolTipText)

            pbHeader.Image = My.Resources.Fields_Primary
            PopulateBindingSources()
            ' Headers are hidden so the only way to change pages is the binding source combo.
            HideTabHeaders(tabBindingSource)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub


    ''' <summary>
    ''' Flat buttons with a 0 by 1 item size collapse the tab strip. Fixed size mode is required,
    ''' otherwise ItemSize is not applied.
    ''' </summary>
    Private Sub HideTabHeaders(tab As TabControl)
        tab.Appearance = TabAppearance.FlatButtons
        tab.ItemSize = New Size(0, 1)
        tab.SizeMode = TabSizeMode.Fixed
    End Sub

#Region "User Controls Events"

    ''' <summary>
    ''' Lists only functions whose return type is Array. Each is paired with its saved schema, or
    ''' with a new, unsaved one when none matches its Id.
    ''' </summary>
    Private Sub LoadFunctions()
        Dim funcRepo As IRepository(Of LeapFunction) = New EntityRepository(Of LeapFunction, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapFunction)(), DataStore)
        Dim funcService As LeapFunctionService = New LeapFunctionService(funcRepo)

        ' Schemas are read once here and handed to every conversion, instead of reading the store
        ' once per function.
        Dim schemas As List(Of SytaRen) = SchemaRepository.List()

        Dim fields = funcService.getFunctions().Where(Function(a As LeapFunction) a.ReturnDataType = DataType.Array).Select(Function(a) ConvertFuncToFieldInfo(a, schemas)).ToList()
        ucCalcTreeView.Fields = fields
        ucCalcTreeView.LoadFields()
    End Sub

    ''' <summary>
    ''' Lists only multi-line questions. Their properties are the fixed pair Text and Value, so
    ''' property editing is turned off.
    ''' </summary>
    Private Sub LoadQuestions()
        Dim askRepo As IRepository(Of LeapAsk) = New EntityRepository(Of LeapAsk, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of LeapAsk)(), DataStore)
        Dim usSvc As LeapAskService = New LeapAskService(askRepo)
        Dim asks As List(Of LeapAsk) = usSvc.GetAsks()
        Dim fields = asks.Where(Function(a As LeapAsk) a.AnswerType = LeapAskAnswerType.MultiLine).Select(Function(a) ConvertAskToFieldInfo(a)).ToList()
        ucQuestionsTreeView.EditProperties = False
        ucQuestionsTreeView.Fields = fields
        ucQuestionsTreeView.LoadFields()
    End Sub

    ''' <summary>
    ''' When the document has no template, the template tree keeps whatever it showed before.
    ''' </summary>
    Private Sub LoadTemplate()
        Dim repo As ITemplateDataStore = New TemplateDataStore()
        Dim template = repo.GetTemplate(TalveRexInfo.WordDocument)
        If template IsNot Nothing Then
            Dim fields As List(Of FieldInfo) = ConvertTablesToFieldInfo(template.Tables)
            ucTemplateTreeView.EditProperties = False
            ucTemplateTreeView.Fields = fields
            ucTemplateTreeView.LoadFields()
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as LoadMatterTables, applied to the calculated-fields combo and cache.
    ''' </summary>
    Private Sub LoadCalculatedFields()
        Try
            m_bLoading = True
            PopulateTablesForCalculatedFields()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
        m_bLoading = False

        Try
            ' When no tables were added, setting index 0 throws; that exception is only logged
            ' here.
            cboCalculatedFieldsTables.SelectedIndex = 0 'This will trigger event and load fields!
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        _IsLoaded = True
    End Sub

    ''' <summary>
    ''' Builds each template table's schema from scratch, with MappingType Table, the table's XPath
    ''' as FieldId and one property per column. For example, columns Name and Amount give two
    ''' properties. Saved schemas are not consulted, so every load creates new Ids.
    ''' </summary>
    Private Function ConvertTablesToFieldInfo(tables As List(Of ElriZa.Templates.AppData.TableValue)) As List(Of FieldInfo)
        Dim fields = New List(Of FieldInfo)
        For Each tableItem As ElriZa.Templates.AppData.TableValue In tables
            Dim schema As New SytaRen With {
                .Id = Guid.NewGuid().ToString(),
                .MappingType = MappingType.Table,
                .FieldId = tableItem.XPath
                }
            For Each columnName In tableItem.ColumnNames
                schema.Properties.Add(New ObjectProperty(columnName))
            Next
            Dim info = New FieldInfo With {
                    .Name = tableItem.Name,
                    .Schema = schema
                }
            fields.Add(info)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' A saved schema is matched on MappingType Function plus the function's Id. Without a match, a
    ''' fresh schema with a new Guid and no properties is used.
    ''' </summary>
    Private Function ConvertFuncToFieldInfo(func As LeapFunction, schemas As List(Of SytaRen)) As FieldInfo
        Dim schema As SytaRen = schemas.Find(Function(a) a.MappingType = MappingType.Function And a.FieldId = func.Id)
        If schema Is Nothing Then
            schema = New SytaRen With {
                .Id = Guid.NewGuid().ToString(),
                .MappingType = MappingType.Function,
                .FieldId = func.Id
                }
        End If

        Dim info = New FieldInfo With {
                .Name = func.Name,
                .Schema = schema
            }

        Return info
    End Function

    ''' <summary>
    ''' Saved schemas are matched on all three of MappingType TableField, tableId and the field's
    ''' id. FieldObject keeps the original AlbeRel, because InsertCalculatedFieldRepeatingSection
    ''' needs it to build the JS path and read the value.
    ''' </summary>
    Private Function ConvertFieldsToFieldInfo(tableId As String, alberels As List(Of AlbeRel), schemas As List(Of SytaRen)) As List(Of FieldInfo)
        Dim fields = New List(Of FieldInfo)
        For Each tableField As AlbeRel In alberels
            Dim schema As SytaRen = schemas.Find(Function(a) a.MappingType = MappingType.TableField And a.TableId = tableId And a.FieldId = tableField.id)
            If schema Is Nothing Then
                schema = New SytaRen With {
                    .Id = Guid.NewGuid().ToString(),
                    .MappingType = MappingType.TableField,
                    .TableId = tableId,
                    .FieldId = tableField.id
                }
            End If

            Dim info = New FieldInfo With {
                    .Name = tableField.name,
                    .Schema = schema,
                    .FieldObject = tableField
                }
            fields.Add(info)
        Next
        Return fields
    End Function

    ''' <summary>
    ''' Always builds a new schema with the fixed Text and Value properties. Question schemas are
    ''' never looked up in the repository.
    ''' </summary>
    Private Function ConvertAskToFieldInfo(ask As LeapAsk) As FieldInfo

        Dim properties As New List(Of ObjectProperty)
        properties.Add(New ObjectProperty("Text"))
        properties.Add(New ObjectProperty("Value"))

        Dim schema = New SytaRen With {
                    .Id = Guid.NewGuid().ToString(),
                    .MappingType = MappingType.Question,
                    .FieldId = ask.Id,
                    .Properties = properties
                }

        Dim info = New FieldInfo With {
                        .Name = ask.Name,
                        .Schema = schema
                    }
        Return info

    End Function
#End Region

#End Region

#Region "Utility functions"

    ''' <summary>
    ''' m_bLoading is held while the combo is filled so no field population runs midway. Finally
    ''' hides the loading indicator, then selecting index 0 raises cmbTables_SelectedIndexChanged to
    ''' fill tvFields.
    ''' </summary>
    Public Sub LoadMatterTables()
        Try
            m_bLoading = True
            PopulateTablesForMatterTable()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
        m_bLoading = False

        Try
            cboMatterTables.SelectedIndex = 0 'This will trigger event and load fields!
        Catch ex As Exception
            _logger.Error(ex)
        End Try
        _IsLoaded = True
    End Sub

    ''' <summary>
    ''' Centres the animation in its parent's client area. A 300 by 200 parent with a 32 by 32 image
    ''' gives a location of (134, 84).
    ''' </summary>
    Private Sub LoadLoadingAnimation()
        Dim objAnimation As Image
        Dim iX As Double, iY As Double
        Dim lngLeft As Long, lngTop As Long

        objAnimation = CType(My.Resources.ResourceManager.GetObject("ajax_loader"), Image)
        picLoadingAnimation.Image = objAnimation

        iX = picLoadingAnimation.Parent.ClientSize.Width
        iY = picLoadingAnimation.Parent.ClientSize.Height
        lngLeft = (iX / 2) - (objAnimation.Width / 2)
        lngTop = (iY / 2) - (objAnimation.Height / 2)
        picLoadingAnimation.Location = New Point(lngLeft, lngTop)
        picLoadingAnimation.Refresh()
    End Sub

    ''' <summary>
    ''' Lists every UIMappingTypes value except None. Template data is shown only when content
    ''' development is enabled. The matter table entry is inserted at the front so index 0, selected
    ''' below, opens that tab by default.
    ''' </summary>
    Private Sub PopulateBindingSources()
        Dim lstBindingSources As List(Of ListItem(Of UIMappingTypes)) = New List(Of ListItem(Of UIMappingTypes))
        For Each bs As UIMappingTypes In [Enum].GetValues(GetType(UIMappingTypes))
            If bs <> UIMappingTypes.None Then
                If bs = UIMappingTypes.LEAPTemplateData AndAlso Not My.AutomationSettings.ContentDevelopmentEnabled Then
                    'Don't display template in settings!
                Else
                    Dim item = New ListItem(Of UIMappingTypes) With {.Name = bs.GetDescription(), .Value = bs}
                    If (bs = UIMappingTypes.LEAPMatterTable) Then
                        lstBindingSources.Insert(0, item)
                    Else
                        lstBindingSources.Add(item)
                    End If
                End If
            End If
        Next
        cboBindingSource.DataSource = lstBindingSources
        cboBindingSource.DisplayMember = "Name"
        cboBindingSource.ValueMember = "Value"
        cboBindingSource.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The label is refreshed at once because loading runs on the UI thread and would otherwise
    ''' block the repaint.
    ''' </summary>
    Private Sub IsLoading(showLoading As Boolean)
        lblLoading.Visible = showLoading
        lblLoading.Refresh()
        picLoadingAnimation.Visible = showLoading
    End Sub

    ''' <summary>
    ''' Fetches tables only when the cache is empty, so later loads neither query again nor add
    ''' duplicate combo items. Names are added in list order to keep combo and list indexes equal.
    ''' </summary>
    Private Sub PopulateTablesForMatterTable()
        If MatterZendaLio Is Nothing OrElse MatterZendaLio.Count = 0 Then
            MatterZendaLio = My.Matters.LocalZendaLio.GetMatterTablesForRepeatingSection(InsertPaneData.MatterGUID, True, True)
            If MatterZendaLio IsNot Nothing Then
                For Each tbl As LEAPTable In MatterZendaLio
                    cboMatterTables.Items.Add(tbl.tableName)
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as PopulateTablesForMatterTable, but passes False, False to the table query and fills
    ''' the calculated-fields cache and combo.
    ''' </summary>
    Private Sub PopulateTablesForCalculatedFields()
        If CalculatedFieldsZendaLio Is Nothing OrElse CalculatedFieldsZendaLio.Count = 0 Then
            CalculatedFieldsZendaLio = My.Matters.LocalZendaLio.GetMatterTablesForRepeatingSection(InsertPaneData.MatterGUID, False, False)
            If CalculatedFieldsZendaLio IsNot Nothing Then
                For Each tbl As LEAPTable In CalculatedFieldsZendaLio
                    cboCalculatedFieldsTables.Items.Add(tbl.tableName)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up a matter table by both id and file order, returning an empty string when there is
    ''' no match.
    ''' </summary>
    Private Function FindTableNameById(tableId As String, fileOrderId As String) As String
        Dim table As LEAPTable = MatterZendaLio.FirstOrDefault(Function(a) a.id = tableId And a.fileOrder = fileOrderId)
        If table IsNot Nothing Then
            Return table.tableName
        End If
        Return String.Empty
    End Function

    Private Sub cmbTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboMatterTables.SelectedIndexChanged
        Try
            IsLoading(True)
            PopulateFields(txtSearch.Text.Trim)

            'Changes the focus ensuring the on leave handler is fired
            tvFields.Select()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
    End Sub

    ''' <summary>
    ''' The placeholder text goes to PopulateFields_JS together with the query, so it can tell an
    ''' unfiltered search from a real one.
    ''' </summary>
    Private Sub PopulateFields(Optional sQueryText As String = "")
        Try
            If m_bLoading = True Then Exit Sub
            Dim oTable = WordInsertFieldCommon.SelectTable(txtFileOrder, MatterZendaLio, cboMatterTables.SelectedIndex)
            PopulateFields_JS(InsertPaneData.AuthToken, tvFields, oTable, True, SEARCH_TEXT, sQueryText, InsertFieldMode.MatterTables)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Invokes the selected table with True and the auth token to get its fields, and keeps only
    ''' those whose dataType is Array. The name filter uses a case-sensitive Contains, so "Part"
    ''' matches "Parties" but not "parties". An empty query or the placeholder applies no filter.
    ''' </summary>
    Private Sub PopulateCalculatedFields(Optional sQueryText As String = "")

        Try
            If m_bLoading = True Then Exit Sub
            Dim schemas As List(Of SytaRen) = SchemaRepository.List()
            Dim oTable = WordInsertFieldCommon.SelectTable(txtFileOrder, CalculatedFieldsZendaLio, cboCalculatedFieldsTables.SelectedIndex)
            Dim allFields = oTable(True, InsertPaneData.AuthToken)
            Dim filteredFields As IEnumerable(Of AlbeRel) = allFields.Where(Function(a) a.dataType = "Array")
            If Not String.IsNullOrEmpty(sQueryText) AndAlso sQueryText <> SEARCH_TEXT Then
                filteredFields = filteredFields.Where(Function(a) a.name.Contains(sQueryText))
            End If
            Dim fields As List(Of FieldInfo) = ConvertFieldsToFieldInfo(oTable.id, filteredFields.ToList, schemas)
            ucCalculatedFieldsTreeView.Fields = fields
            ucCalculatedFieldsTreeView.LoadFields()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    Private Sub tvFields_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvFields.NodeMouseDoubleClick
        InsertMatterTableRepeatingSection()
    End Sub

    ''' <summary>
    ''' Builds a repeating section bound to the whole list of the selected matter table, with the
    ''' double-clicked field as the repeated property.
    ''' </summary>
    Private Sub InsertMatterTableRepeatingSection()
        Try
            ' The combo index is resolved against MatterZendaLio, which relies on items being
            ' added in list order.
            Dim matterTable As LocalLeapTable = SelectTable(txtFileOrder, MatterZendaLio, cboMatterTables.SelectedIndex)
            Dim field = DirectCast(tvFields.SelectedNode.Tag, AlbeRel)
            ' Runs before field.jsPath is read below; its return value is not kept here.
            WordContentControls.ReturnJSPath(matterTable, field, matterTable.fileOrder, InsertPaneData.AuthToken, True, TalveRexInfo.UseRenraRiaServices)
            ' With a JSName of party, mapping is matter.partyList. A field path of
            ' matter.partyList[0].name then gives the property name "name".
            Dim mapping As String = $"matter.{matterTable.JSName.ToCamelCase}List"
            Dim title = $"RepeatingSection - {mapping}"

            'NOTE: This codes assumes that any java script path is one level deep!!
            Dim propertyName = field.jsPath.Replace($"{mapping}[0].", "")

            ' The value is the whole list at the mapping path, read through a AlbeRel built only
            ' to hold that path.
            Dim rawValue = New AlbeRel With {.jsPath = mapping}(TalveRexInfo)
            ' TableId ties the section to the matter table. RepeatTableRow follows the checkbox,
            ' so the same field can repeat rows or whole content.
            Dim sectionInfo = New TableFieldInfo With {
                .Title = title,
                .IsCheckbox = False,
                .Mapping = mapping,
                .PropertyName = propertyName,
                .MappingType = MappingType.TableField,
                .RepeatTableRow = chkTableField.Checked,
                .Value = rawValue,
                .TableId = matterTable.Id,
                .Region = TalveRexInfo.Region,
                .CurrencyCode = TalveRexInfo.CurrencyCode
            }

            InsertTableField(sectionInfo)

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Used by the function, question and template tabs, which have no table. Mapping is the
    ''' schema's FieldId: the function id, ask id or table XPath. TableId is left empty.
    ''' </summary>
    Private Sub InsertRepeatingSection(field As FieldInfo, propertyName As String, fieldMappingType As MappingType, rawValue As String)
        Try
            Dim rsTitle = $"RepeatingSection - {field.Name}"
            Dim sectionInfo = New TableFieldInfo With {
                .Title = rsTitle,
                .IsCheckbox = False,
                .Mapping = field.Schema.FieldId,
                .PropertyName = propertyName,
                .MappingType = fieldMappingType,
                .RepeatTableRow = chkTableField.Checked,
                .Value = rawValue,
                .TableId = String.Empty,
                .Region = TalveRexInfo.Region,
                .CurrencyCode = TalveRexInfo.CurrencyCode
            }

            InsertTableField(sectionInfo)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub
#End Region

#Region "Handlers for Search TextBox in tvFields"

    ''' <summary>
    ''' Restores the grey placeholder when the box is left blank. The flag is raised around the
    ''' change so TextChanged does not start a search.
    ''' </summary>
    Private Sub txtSearch_Leave(sender As Object, e As EventArgs) Handles txtSearch.Leave, txtSearchCalculatedFields.Leave
        Dim objTextBox As TextBox = DirectCast(sender, TextBox)
        If Trim(objTextBox.Text) = "" Then
            m_bOnEnterLeave = True
            objTextBox.Text = SEARCH_TEXT
            objTextBox.ForeColor = Color.Gray
            m_bOnEnterLeave = False
        End If
    End Sub

    ''' <summary>
    ''' Debounces typing: each keystroke stops and restarts the 500 ms timer, so typing three
    ''' letters 100 ms apart triggers one search, 500 ms after the last letter.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged, txtSearchCalculatedFields.TextChanged
        Try
            If Trim(DirectCast(sender, TextBox).Text) = "Search Fields" Then Exit Sub
            If m_bOnEnterLeave = True Then Exit Sub
            If IsNothing(m_oTimeSinceLastKeyPress) Then
                m_oTimeSinceLastKeyPress = New Timer
            Else
                m_oTimeSinceLastKeyPress.Stop()
            End If

            With m_oTimeSinceLastKeyPress
                .Interval = 500
                .Start()
            End With

        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Stopping first makes each pause in typing produce exactly one search. The matter tab
    ''' searches its fields; every other tab refreshes calculated fields.
    ''' </summary>
    Private Sub m_oTimeSinceLastKeyPress_Tick(sender As Object, e As EventArgs) Handles m_oTimeSinceLastKeyPress.Tick
        Try
            m_oTimeSinceLastKeyPress.Stop()
            If tabBindingSource.SelectedTab Is tpMatterTables Then
                PopulateFields(txtSearch.Text.Trim)
            Else
                PopulateCalculatedFields(txtSearchCalculatedFields.Text.Trim())
            End If
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the placeholder on entry and switches to normal text colour, again with the flag
    ''' raised so no search starts.
    ''' </summary>
    Private Sub txtSearch_Enter(sender As Object, e As EventArgs) Handles txtSearch.Enter, txtSearchCalculatedFields.Enter
        Dim objTextBox As TextBox = DirectCast(sender, TextBox)
        If objTextBox.Text = SEARCH_TEXT Then
            m_bOnEnterLeave = True
            objTextBox.Text = String.Empty
            objTextBox.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            m_bOnEnterLeave = False
        End If
    End Sub
#End Region

#Region "Calcs"
    ''' <summary>
    ''' Shared by the functions and calculated-fields trees. A schema with properties is saved under
    ''' its Id; one with none is removed. Only schemas with chosen properties are found again by
    ''' later loads.
    ''' </summary>
    Private Sub ucCalcTreeView_PropertiesChanged(field As FieldInfo) Handles ucCalcTreeView.PropertiesChanged, ucCalculatedFieldsTreeView.PropertiesChanged
        Dim schemaRepo As IRepository(Of SytaRen) = New EntityRepository(Of SytaRen, WordDocumentDataStore)(XmlConverterFactory.GetXmlConverter(Of SytaRen)(), New WordDocumentDataStore(TalveRexInfo.WordDocument))
        If field.Schema.Properties.Count > 0 Then
            schemaRepo.AddOrUpdate(field.Schema, field.Schema.Id)
        Else
            schemaRepo.Remove(field.Schema.Id)
        End If
    End Sub

    ''' <summary>
    ''' Functions are inserted with an empty JSON array as the initial value.
    ''' </summary>
    Private Sub ucCalcTreeView_PropertyDoubleClicked(field As FieldInfo, propertyName As String) Handles ucCalcTreeView.PropertyDoubleClicked
        InsertRepeatingSection(field, propertyName, MappingType.Function, "[]")
    End Sub
#End Region

#Region "Question"
    Private Sub ucQuestionsTreeView_PropertyDoubleClicked(field As FieldInfo, propertyName As String) Handles ucQuestionsTreeView.PropertyDoubleClicked
        ' Questions also start from an empty JSON array value.
        InsertRepeatingSection(field, propertyName, MappingType.Question, "[]")
    End Sub
#End Region

#Region "Template Data"

    ''' <summary>
    ''' The raw value is read from the template data store using the table's XPath, held in FieldId.
    ''' </summary>
    Private Sub ucTemplateTreeView_PropertyDoubleClicked(field As FieldInfo, propertyName As String) Handles ucTemplateTreeView.PropertyDoubleClicked
        Dim rawValue = New TemplateDataStore().GetTemplateRawValue(m_TalveRexInfo, field.Schema.FieldId)
        InsertRepeatingSection(field, propertyName, MappingType.Table, rawValue)
    End Sub

#End Region

#Region "Calculated Fields"

    Private Sub ucCalculatedFieldsTreeView_PropertyDoubleClicked(field As FieldInfo, propertyName As String) Handles ucCalculatedFieldsTreeView.PropertyDoubleClicked
        InsertCalculatedFieldRepeatingSection(field, propertyName)
    End Sub

    ''' <summary>
    ''' The mapping is the JS path built from the table and the stored AlbeRel. The value comes from
    ''' invoking that AlbeRel with the document info, and the section is tied to the table's Id.
    ''' </summary>
    Private Sub InsertCalculatedFieldRepeatingSection(field As FieldInfo, propertyName As String)
        Try
            Dim calcTable As LocalLeapTable = SelectTable(txtFileOrder, CalculatedFieldsZendaLio, cboCalculatedFieldsTables.SelectedIndex)
            Dim mapping = WordContentControls.ReturnJSPath(calcTable, field.FieldObject, calcTable.fileOrder, InsertPaneData.AuthToken, True, TalveRexInfo.UseRenraRiaServices)
            Dim rawValue = field.FieldObject(TalveRexInfo)
            Dim rsTitle = $"RepeatingSection - {mapping}"
            Dim sectionInfo = New TableFieldInfo With {
                .Title = rsTitle,
                .IsCheckbox = False,
                .Mapping = mapping,
                .PropertyName = propertyName,
                .MappingType = MappingType.TableField,
                .RepeatTableRow = chkTableField.Checked,
                .Value = rawValue,
                .TableId = calcTable.Id,
                .Region = TalveRexInfo.Region,
                .CurrencyCode = TalveRexInfo.CurrencyCode
            }

            InsertTableField(sectionInfo)
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        End Try
    End Sub

#End Region

#Region "Content Controls"

    ''' <summary>
    ''' The service returns the inserted content control or Nothing. Only an inserted control is
    ''' passed on to UpdateIfFieldUpdateList.
    ''' </summary>
    Private Sub InsertTableField(sectionInfo As TableFieldInfo)
        Dim cc As Microsoft.Office.Interop.Word.ContentControl = m_ContentControlService.InsertTableField(TalveRexInfo, sectionInfo)
        If cc IsNot Nothing Then
            UpdateIfFieldUpdateList(TalveRexInfo, cc)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Maps each binding source to its tab page and loader. Case Else covers template data and any
    ''' other value.
    ''' </summary>
    Private Sub cmbBindingSource_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboBindingSource.SelectedIndexChanged
        Select Case CType(cboBindingSource.SelectedItem.Value, UIMappingTypes)
            Case UIMappingTypes.LEAPMatterTable
                tabBindingSource.SelectedTab = tpMatterTables
                LoadMatterTables()
            Case UIMappingTypes.LEAPJsPath
                tabBindingSource.SelectedTab = tpCalcFields
                LoadCalculatedFields()
            Case UIMappingTypes.LEAPFunction
                tabBindingSource.SelectedTab = tpCalcs
                LoadFunctions()
            Case UIMappingTypes.LEAPAsk
                tabBindingSource.SelectedTab = tpQuestions
                LoadQuestions()
            Case Else
                tabBindingSource.SelectedTab = tpTemplateData
                LoadTemplate()
        End Select
    End Sub


    ''' <summary>
    ''' Refreshes the calculated fields tree for the newly chosen table, honouring the current
    ''' search text.
    ''' </summary>
    Private Sub cboCalculatedFieldsTables_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboCalculatedFieldsTables.SelectedIndexChanged
        Try
            IsLoading(True)
            PopulateCalculatedFields(txtSearchCalculatedFields.Text.Trim)

            'Changes the focus ensuring the on leave handler is fired
            tvFields.Select()
        Catch ex As Exception
            _logger.Error(ex)
            ErrorHandlerUtils.ShowUnexpectedError(ex, My.AutomationSettings.ApplicationName)
        Finally
            IsLoading(False)
        End Try
    End Sub

End Class
