' Lets the user pick a data source for a field (a JsPath entry, an Ask, a Function, a template
' data field, or none) plus an optional display format, and reports each choice through events.
' InitializeUserControl must run first: it binds the active Word document, fills the type combo
' from the allowed-type bit mask and only then hooks the combo's change handler. A combo change or
' a SetMappings call stores the type in the private UIMapping holder and runs LoadMappings.
' LoadMappings shows the matching hidden tab page, loads its list on first use and restores the
' stored format. Each list's selection handler builds a LeapValue and raises
' SelectedMappingChanged, while GetMapping reads the current selection back with the format string
' kept in txtFormat.Tag.
Imports System.Text.RegularExpressions
Imports ElriZa.Content.Contracts.Models
Imports ElriZa.Content.Models
Imports ElriZa.Robin.FormatFields
Imports BrilaTro.Extensions
Imports ElriZa.Templates.AppData
Imports ElriZa.Content

Public Class ucMapping

    ''' <summary>
    ''' Raised with a freshly built LeapValue whenever the active list's selection changes. It is
    ''' also raised after each mapping-type switch for whatever is then selected.
    ''' </summary>
    Public Event SelectedMappingChanged(sender As Object, e As SelectedMappingEventArgs)
    Public Event SelectedMappingTypeChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised only when the format dialog returns a format string that differs from the one already
    ''' held in txtFormat.Tag.
    ''' </summary>
    Public Event SelectedFormatChanged(sender As Object, e As SelectedFormatChangedArgs)

    Private _initializationData As InsertPaneSettings
    Private _TalveRex As TalveRexument = Nothing
    ''' <summary>
    ''' Bit mask of every mapping type, suitable as the allowedMapping argument to
    ''' InitializeUserControl.
    ''' </summary>
    Public Shared ALLMAPPING As Integer = UIMappingTypes.LEAPJsPath Or UIMappingTypes.LEAPAsk Or UIMappingTypes.LEAPFunction Or UIMappingTypes.LEAPTemplateData Or UIMappingTypes.None

    ''' <summary>
    ''' Starts as a JsPath mapping, so LoadMappings has a type and value to work with before
    ''' SetMappings is ever called.
    ''' </summary>
    Private _uiMapping As UIMapping = New UIMapping(New LeapValue With {.MappingType = MappingType.JsPath})

    ''' <summary>
    ''' Bit mask tested by IsMappingAllowed; it decides which types appear in the combo and which
    ''' mappings SetMappings accepts.
    ''' </summary>
    Private _allowedMapping As Integer

    Public Property DefaultJsPathTable As String

    Public Property DefaultJsPathTableFileOrder As String
    Public Property RestrictDatatype As Boolean = False
    Public Property DatatypeType As String
    ''' <summary>
    ''' When set to an Ask or Inquiry mapping, the entry whose Id equals its Mapping is dropped from
    ''' the ask or function list, so a field cannot map to itself.
    ''' </summary>
    Public Property ExcludedMapping As LeapValue = Nothing

    ''' <summary>
    ''' The handler is added after PupulateMappingTypes so that binding the combo's DataSource does
    ''' not trigger a load before the control is set up. Throws if no active document can be
    ''' obtained.
    ''' </summary>
    Public Shadows Sub InitializeUserControl(initData As InsertPaneSettings, allowedMapping As Integer)
        _initializationData = initData
        _allowedMapping = allowedMapping
        ' GetAskList and GetFunctionList later read _TalveRex.WordDocument, so the control cannot
        ' work without an active document.
        If (OfficeApplications.Word.Word.ReturnActiveDocumentAsTalveRexument(_TalveRex, True) = LEAPFunctionResult.Failure) Then
            Throw New ApplicationException("Cannot retrieve active document")
        End If
        PupulateMappingTypes()
        HideTabHeaders()
        AddHandler cmbMappingTypes.SelectedIndexChanged, AddressOf cmbMappingTypes_SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' Shrinks the tab headers to zero width and one pixel high, so pages can only be switched from
    ''' code through tcMapping.SelectTab.
    ''' </summary>
    Private Sub HideTabHeaders()
        tcMapping.Appearance = TabAppearance.FlatButtons
        tcMapping.ItemSize = New Size(0, 1)
        tcMapping.SizeMode = TabSizeMode.Fixed
    End Sub

    ''' <summary>
    ''' True only when every bit of the type is present in the mask. A type whose value is zero
    ''' would always pass, because And with zero gives zero.
    ''' </summary>
    Private Function IsMappingAllowed(uiMappingType As UIMappingTypes) As Boolean
        Return (_allowedMapping And uiMappingType) = uiMappingType
    End Function

    ''' <summary>
    ''' Walks every UIMappingTypes value and keeps the allowed ones, each shown by its enum
    ''' description. The combo's ValueMember is the enum value, so SelectedValue can be compared
    ''' against UIMappingTypes directly.
    ''' </summary>
    Private Sub PupulateMappingTypes()
        Dim items As List(Of ListItem(Of UIMappingTypes)) = New List(Of ListItem(Of UIMappingTypes))
        For Each uiMappingType As UIMappingTypes In [Enum].GetValues(GetType(UIMappingTypes))
            If IsMappingAllowed(uiMappingType) Then
                items.Add(New ListItem(Of UIMappingTypes) With {.Name = CType(uiMappingType, [Enum]).GetDescription(), .Value = uiMappingType})
            End If
        Next
        cmbMappingTypes.DataSource = items
        cmbMappingTypes.DisplayMember = "Name"
        cmbMappingTypes.ValueMember = "Value"
    End Sub


    ''' <summary>
    ''' Sets btnSetFormat from the item selected on the active tab. JsPath is enabled unless
    ''' DataType is "Array", Ask only for List answers, Function only for List return types, and
    ''' template data unless the field is a TableValue. If nothing is selected, the button keeps its
    ''' previous state.
    ''' </summary>
    Public Sub EnbaleDisableFormatting()

        Select Case cmbMappingTypes.SelectedValue
            Case UIMappingTypes.LEAPJsPath
                Dim jspath = UcJsPathList1.Mapping
                If (jspath IsNot Nothing) Then
                    Dim disableSetFormat = If(jspath.DataType <> "Array", True, False)
                    EnableDisableSetFormat(disableSetFormat)
                End If
            Case UIMappingTypes.LEAPAsk
                If (listAsks.SelectedItem IsNot Nothing) Then
                    Dim disableSetFormat = If(CType(listAsks.SelectedItem, LeapAsk).AnswerType = LeapAskAnswerType.List, False, True)
                    EnableDisableSetFormat(disableSetFormat)
                End If
            Case UIMappingTypes.LEAPFunction
                If (listFunctions.SelectedItem IsNot Nothing) Then
                    Dim disableSetFormat = If(CType(listFunctions.SelectedItem, LeapFunction).ReturnDataType = DataType.List, False, True)
                    EnableDisableSetFormat(disableSetFormat)
                End If
            Case UIMappingTypes.LEAPTemplateData
                Dim field = ucTemplateFields.GetSelectedField()
                If (field IsNot Nothing) Then
                    Dim disableSetFormat = If(field.GetType() IsNot GetType(TableValue), True, False)
                    EnableDisableSetFormat(disableSetFormat)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Disabling also clears the shown description and the stored format string, so GetMapping
    ''' cannot return a format chosen for an earlier selection.
    ''' </summary>
    Private Sub EnableDisableSetFormat(allowSetFormat As Boolean)
        If (Not allowSetFormat) Then
            btnSetFormat.Enabled = False
            txtFormat.Text = String.Empty
            txtFormat.Tag = String.Empty
            Return
        End If
        btnSetFormat.Enabled = True
    End Sub

    ''' <summary>
    ''' Does nothing while the JsPath control has no mapping, so no event carries a Nothing mapping.
    ''' </summary>
    Public Sub JsPathList_SelectedFieldChanged(sender As Object, e As EventArgs)
        Dim newMapping As LeapValue = CType(sender, ucJsPathList).Mapping
        If (newMapping IsNot Nothing) Then
            EnbaleDisableFormatting()
            RaiseEvent SelectedMappingChanged(Me, New SelectedMappingEventArgs() With {.Mapping = newMapping})
        End If
    End Sub

    ''' <summary>
    ''' The LeapValue raised here carries only DisplayName and the XPath. GetMapping also fills
    ''' MappingType and DataType for this case.
    ''' </summary>
    Public Sub TemplateFieldList_SelectedFieldChanged(sender As Object, e As EventArgs)
        Dim templateFieldList = CType(sender, ucTemplateFieldList)
        Dim tableItem = ucTemplateFields.GetSelectedField()
        If (tableItem IsNot Nothing) Then
            Dim newMapping = New LeapValue
            newMapping.DisplayName = tableItem.DisplayName
            newMapping.Mapping = tableItem.XPath
            EnbaleDisableFormatting()
            RaiseEvent SelectedMappingChanged(Me, New SelectedMappingEventArgs() With {.Mapping = newMapping})
        End If
    End Sub

    ''' <summary>
    ''' The raised mapping uses the ask's Id as Mapping and its Name as DisplayName; the same
    ''' pairing is used when GetMapping reads the ask back.
    ''' </summary>
    Public Sub ListAsks_SelectedValueChanged(sender As Object, e As EventArgs)
        If (listAsks.SelectedItem IsNot Nothing) Then
            Dim selectedAsk = CType(listAsks.SelectedItem, LeapAsk)
            Dim newMapping = New LeapValue
            newMapping.DisplayName = selectedAsk.Name
            newMapping.Mapping = selectedAsk.Id
            EnbaleDisableFormatting()
            RaiseEvent SelectedMappingChanged(Me, New SelectedMappingEventArgs() With {.Mapping = newMapping})
        End If
    End Sub

    ''' <summary>
    ''' Besides name and Id, the function's return type description is copied into DataType.
    ''' </summary>
    Public Sub ListFunctions_SelectedValueChanged(sender As Object, e As EventArgs)
        If (listFunctions.SelectedItem IsNot Nothing) Then
            Dim selectedFunction As LeapFunction = CType(listFunctions.SelectedItem, LeapFunction)
            Dim newMapping = New LeapValue
            newMapping.DisplayName = selectedFunction.Name
            newMapping.Mapping = selectedFunction.Id
            newMapping.DataType = selectedFunction.ReturnDataType.GetDescription()
            EnbaleDisableFormatting()
            RaiseEvent SelectedMappingChanged(Me, New SelectedMappingEventArgs() With {.Mapping = newMapping})
        End If
    End Sub


    ''' <summary>
    ''' Reads the asks stored in the active Word document through the repository and service. An
    ''' Ask-type ExcludedMapping filters out the entry with the matching Id.
    ''' </summary>
    Private Function GetAskList() As List(Of Models.LeapAsk)
        Dim entityRepoAsk = New Repository.EntityRepository(Of LeapAsk, Repository.WordDocumentDataStore)(Repository.XmlConverterFactory.GetXmlConverter(Of LeapAsk)(), New Repository.WordDocumentDataStore(_TalveRex.WordDocument))
        Dim leapAskService = New LeapAskService(entityRepoAsk)
        Dim askList As List(Of LeapAsk)
        If (ExcludedMapping IsNot Nothing AndAlso ExcludedMapping.MappingType = MappingType.Ask) Then
            askList = leapAskService.GetAsks().Where(Function(ask) ask.Id <> ExcludedMapping.Mapping).ToList()
        Else
            askList = leapAskService.GetAsks()
        End If
        Return askList
    End Function

    ''' <summary>
    ''' Same document-backed lookup as GetAskList, excluding an Inquiry-type ExcludedMapping. With
    ''' RestrictDatatype on, "Array" keeps only List-returning functions and "Boolean" keeps only
    ''' True_False ones. Any other DatatypeType leaves the list unfiltered.
    ''' </summary>
    Private Function GetFunctionList() As List(Of LeapFunction)
        Dim entityRepoFunction = New Repository.EntityRepository(Of LeapFunction, Repository.WordDocumentDataStore)(Repository.XmlConverterFactory.GetXmlConverter(Of LeapFunction)(), New Repository.WordDocumentDataStore(_TalveRex.WordDocument))
        Dim functionService = New LeapFunctionService(entityRepoFunction)
        Dim functionList As List(Of Models.LeapFunction)
        If (ExcludedMapping IsNot Nothing AndAlso ExcludedMapping.MappingType = MappingType.Inquiry) Then
            functionList = functionService.getFunctions().Where(Function(fn) fn.Id <> ExcludedMapping.Mapping).ToList()
        Else
            functionList = functionService.getFunctions()
        End If

        If (RestrictDatatype) Then
            If (DatatypeType = "Array") Then
                functionList = functionList.Where(Function(fn) fn.ReturnDataType = DataType.List).ToList()
            ElseIf (DatatypeType = "Boolean") Then
                functionList = functionList.Where(Function(fn) fn.ReturnDataType = DataType.True_False).ToList()
            End If
        End If
        Return functionList
    End Function

    ''' <summary>
    ''' Loads only once. Once DataSource is set, later calls leave both the list and its selection
    ''' untouched, so selectedValue is ignored. Setting Text picks the item whose displayed name
    ''' matches. The handler is attached afterwards, so this initial selection raises no
    ''' SelectedMappingChanged.
    ''' </summary>
    Private Sub LoadAsks(selectedValue As String)
        listAsks.DisplayMember = "Name"
        If (listAsks.DataSource Is Nothing) Then
            listAsks.DataSource = GetAskList()
            If (Not String.IsNullOrEmpty(selectedValue)) Then
                listAsks.Text = selectedValue
                EnbaleDisableFormatting()
            End If
            AddHandler listAsks.SelectedValueChanged, AddressOf ListAsks_SelectedValueChanged
        End If
    End Sub

    ''' <summary>
    ''' Same load-once pattern as LoadAsks, applied to the function list and matched on the function
    ''' name.
    ''' </summary>
    Private Sub LoadFunctions(selectedValue As String)
        listFunctions.DisplayMember = "Name"
        If (listFunctions.DataSource Is Nothing) Then
            Dim functions As IList(Of Models.LeapFunction) = GetFunctionList()
            listFunctions.DataSource = functions
            If (Not String.IsNullOrEmpty(selectedValue)) Then
                listFunctions.Text = selectedValue
                EnbaleDisableFormatting()
            End If
            AddHandler listFunctions.SelectedValueChanged, AddressOf ListFunctions_SelectedValueChanged
        End If
    End Sub

    ''' <summary>
    ''' Removing before adding keeps exactly one subscription however many times this runs, because
    ''' RemoveHandler on an absent handler does nothing.
    ''' </summary>
    Private Sub LoadTemplateFieldList(selectedValue As String)
        ucTemplateFields.SetSelectedField(selectedValue)
        EnbaleDisableFormatting()
        RemoveHandler ucTemplateFields.SelectedFieldChanged, AddressOf TemplateFieldList_SelectedFieldChanged
        AddHandler ucTemplateFields.SelectedFieldChanged, AddressOf TemplateFieldList_SelectedFieldChanged
    End Sub

    Public Function GenerateParameterName(mapping As String)
        mapping = mapping.Replace("matter.", String.Empty)
        mapping = mapping.Replace("/item[1]", String.Empty)
        mapping = mapping.Replace("TemplateData/", String.Empty).Replace("/", "_").Replace("@", String.Empty)
        ' Matches a single digit only, so "List[12]" is left as it is. Index 0 becomes 1 and is
        ' dropped entirely; for example "Parties_List[0]_Name" gives "Parties__Name".
        Dim listPattern As New Regex("List\[[0-9]\]")
        Dim listMatch As Match = listPattern.Match(mapping, 0)
        While (listMatch.Success())
            Dim indexAsInt As Integer = Integer.Parse(listMatch.Value.Replace("List[", String.Empty).Replace("]", String.Empty)) + 1
            If (indexAsInt > 1) Then
                ' Replace swaps every occurrence of the matched text at once, so a repeated
                ' "List[n]" later found by NextMatch is already gone and that replace changes
                ' nothing.
                mapping = mapping.Replace(listMatch.Value, indexAsInt)
            Else
                mapping = mapping.Replace(listMatch.Value, String.Empty)
            End If
            ' NextMatch scans the string as it was before these replacements; this still works
            ' because each replacement is done by text.
            listMatch = listMatch.NextMatch()
        End While
        mapping = mapping.Replace("$", "")
        Return mapping.ToCamelCase()
    End Function

    ''' <summary>
    ''' Returns Nothing when the active tab has no selection. The JsPath case returns the JsPath
    ''' control's own mapping object instead of the new LeapValue.
    ''' </summary>
    Public Function GetMapping() As LeapValue
        Dim mapping = New LeapValue
        Select Case cmbMappingTypes.SelectedValue
            Case UIMappingTypes.LEAPJsPath
                mapping = UcJsPathList1.Mapping
                If (mapping Is Nothing) Then
                    Return Nothing
                End If
            Case UIMappingTypes.LEAPAsk
                If (listAsks.SelectedItem Is Nothing) Then
                    Return Nothing
                End If
                mapping.MappingType = MappingType.Ask
                mapping.DisplayName = CType(listAsks.SelectedItem, Models.LeapAsk).Name
                mapping.Mapping = CType(listAsks.SelectedItem, Models.LeapAsk).Id
            Case UIMappingTypes.LEAPFunction
                If (listFunctions.SelectedItem Is Nothing) Then
                    Return Nothing
                End If
                mapping.MappingType = MappingType.Inquiry
                mapping.DisplayName = CType(listFunctions.SelectedItem, Models.LeapFunction).Name
                mapping.Mapping = CType(listFunctions.SelectedItem, Models.LeapFunction).Id
                mapping.DataType = CType(listFunctions.SelectedItem, Models.LeapFunction).ReturnDataType.GetDescription()
            Case UIMappingTypes.LEAPTemplateData
                Dim tableItem = ucTemplateFields.GetSelectedField()
                If (tableItem Is Nothing) Then
                    Return Nothing
                End If
                mapping.MappingType = MappingType.Template
                mapping.DisplayName = tableItem.DisplayName
                mapping.Mapping = tableItem.XPath
                mapping.DataType = tableItem.DataType
            ' Returns early, so no format from txtFormat.Tag is attached to a "No Data Source"
            ' mapping.
            Case UIMappingTypes.None
                mapping.DisplayName = "No Data Source"
                mapping.Mapping = String.Empty
                mapping.Format = String.Empty
                mapping.MappingType = MappingType.None
                Return mapping
        End Select
        ' txtFormat.Tag holds the raw format string, while txtFormat.Text only shows its
        ' description.
        mapping.Format = txtFormat.Tag
        Return mapping
    End Function

    Private Sub ShowHideFormatControls(show As Boolean)
        btnSetFormat.Visible = show
        lblFormat.Visible = show
        txtFormat.Visible = show
    End Sub

    Private Sub btnSetFormat_Click(sender As Object, e As EventArgs) Handles btnSetFormat.Click
        ' The current format string is passed in so the dialog can start from it. A Nothing result
        ' leaves everything unchanged.
        Dim result As FormatFieldsOutput = (New ElriZa.Robin.Facade.UIApplicationFacadeService).FormatFieldsDialog(New FormatFieldsInput With {.FormatString = txtFormat.Tag})

        If (result IsNot Nothing) Then
            ' Compared before Tag is overwritten; otherwise the change could never be detected.
            Dim fieldFormatChanged As Boolean = result.SelectedFormat.formatString <> txtFormat.Tag

            txtFormat.Text = result.SelectedFormat.description
            txtFormat.Tag = result.SelectedFormat.formatString

            If (fieldFormatChanged) Then
                RaiseEvent SelectedFormatChanged(Me, New SelectedFormatChangedArgs() With {.FormatString = result.SelectedFormat.formatString})
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the description for a stored format string from the service at the configured
    ''' server location and currency. An empty string skips the call and yields Nothing.
    ''' </summary>
    Private Function GetFieldFormat(formatstring As String) As SelriTixter.FieldFormat
        Dim selriTixService As SelriTixter.ISelriTixService
        Dim data As SelriTixter.FieldFormat
        If (Not String.IsNullOrEmpty(formatstring)) Then
            selriTixService = New SelriTixter.SelriTixService(My.AutomationSettings.LEAPServerLocation.ToString(), My.AutomationSettings.CurrencyCode)
            data = selriTixService.GetFieldFormatsByFormatString(formatstring)
        Else
            data = Nothing
        End If
        Return data
    End Function

    Private Sub ucMapping_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ThemeColor.SetSecondaryButtonColor(btnSetFormat)
    End Sub

    ''' <summary>
    ''' A Boolean-only restriction switches the JsPath control to BooleanOnlyMapping mode. The
    ''' control is initialised only the first time it is shown. The handler is re-subscribed without
    ''' duplicates, as in LoadTemplateFieldList.
    ''' </summary>
    Private Async Function LoadJsPathLists(jspathControl As ucJsPathList) As Task
        jspathControl.DefaultTable = DefaultJsPathTable
        jspathControl.DefaultTableFileOrder = DefaultJsPathTableFileOrder
        If (RestrictDatatype AndAlso DatatypeType = "Boolean") Then
            jspathControl.Mode = InsertFieldMode.BooleanOnlyMapping
        Else
            jspathControl.Mode = InsertFieldMode.Mapping
        End If
        If (Not jspathControl.IsLoaded) Then
            jspathControl.InsertPaneData = _initializationData
            jspathControl.InitializeUserControl()
        End If
        EnbaleDisableFormatting()
        RemoveHandler jspathControl.SelectedFieldChanged, AddressOf JsPathList_SelectedFieldChanged
        AddHandler jspathControl.SelectedFieldChanged, AddressOf JsPathList_SelectedFieldChanged
    End Function

    ''' <summary>
    ''' After the tab is loaded, the current selection's handler is called directly. This raises
    ''' SelectedMappingChanged for whatever is already selected, because switching tabs alone
    ''' changes no list selection.
    ''' </summary>
    Private Async Sub cmbMappingTypes_SelectedIndexChanged(sender As Object, e As EventArgs)
        RaiseEvent SelectedMappingTypeChanged(Me, e)
        Dim selectedMappingType As UIMappingTypes = CType(cmbMappingTypes.SelectedValue, UIMappingTypes)
        _uiMapping.MappingType = selectedMappingType
        Await LoadMappings()
        Select Case selectedMappingType
            Case UIMappingTypes.LEAPJsPath
                JsPathList_SelectedFieldChanged(UcJsPathList1, e)
            Case UIMappingTypes.LEAPAsk
                ListAsks_SelectedValueChanged(listAsks, e)
            Case UIMappingTypes.LEAPFunction
                ListFunctions_SelectedValueChanged(listFunctions, e)
            Case UIMappingTypes.LEAPTemplateData
                TemplateFieldList_SelectedFieldChanged(ucTemplateFields, e)
        End Select
    End Sub

    ''' <summary>
    ''' Converts the LeapValue's MappingType straight to UIMappingTypes, which relies on the two
    ''' enums sharing numeric values. A disallowed type is replaced by an empty mapping of the
    ''' combo's current type. If the combo selection changes here, its handler also runs
    ''' LoadMappings.
    ''' </summary>
    Public Async Function SetMappings(mapping As LeapValue) As Task
        If IsMappingAllowed(mapping.MappingType) Then
            _uiMapping.MappingValue = mapping
            cmbMappingTypes.SelectedValue = _uiMapping.MappingType
        Else
            _uiMapping.MappingValue = New LeapValue With {.MappingType = CType(cmbMappingTypes.SelectedValue, MappingType)}
        End If
        Await LoadMappings()
    End Function

    ''' <summary>
    ''' EnbaleDisableFormatting runs inside the tab loads, so btnSetFormat.Enabled already reflects
    ''' the new selection when the stored format is restored below.
    ''' </summary>
    Private Async Function LoadMappings() As Task
        Select Case _uiMapping.MappingType
            Case UIMappingTypes.LEAPJsPath
                tcMapping.SelectTab(tpLeapJsPath)
                Await LoadJsPathLists(UcJsPathList1)
                ' Assigned after LoadJsPathLists so that initialising the control does not
                ' overwrite the restored mapping.
                UcJsPathList1.Mapping = _uiMapping.MappingValue
            Case UIMappingTypes.LEAPAsk
                tcMapping.SelectTab(tpLeapAsk)
                LoadAsks(_uiMapping.MappingValue.DisplayName)
            Case UIMappingTypes.LEAPFunction
                tcMapping.SelectTab(tpLeapFunction)
                LoadFunctions(_uiMapping.MappingValue.DisplayName)
            Case UIMappingTypes.LEAPTemplateData
                tcMapping.SelectTab(tpTemplate)
                ' Template fields are matched by XPath, while asks and functions are matched by
                ' display name.
                LoadTemplateFieldList(_uiMapping.MappingValue.Mapping)
            Case UIMappingTypes.None
                tcMapping.Visible = False
                ShowHideFormatControls(False)
        End Select

        If (_uiMapping.MappingType <> UIMappingTypes.None) Then
            tcMapping.Visible = True
            ShowHideFormatControls(True)
            ' The stored format is shown only when it resolves to a known format and the selection
            ' allows formatting; otherwise both Text and Tag are cleared.
            Dim fieldFormat As SelriTixter.FieldFormat = GetFieldFormat(_uiMapping.MappingValue.Format)
            If (fieldFormat IsNot Nothing AndAlso btnSetFormat.Enabled) Then
                txtFormat.Text = fieldFormat.description
                txtFormat.Tag = fieldFormat.formatString
            Else
                txtFormat.Text = String.Empty
                txtFormat.Tag = String.Empty
            End If
        End If
    End Function

    ''' <summary>
    ''' Holds the last mapping set on the control. Assigning MappingValue also copies its
    ''' MappingType, so the value must never be Nothing, or the setter throws.
    ''' </summary>
    Private Class UIMapping
        Public Sub New(mapping As LeapValue)
            MappingValue = mapping
        End Sub

        Public Property MappingType As UIMappingTypes
        Private _mapping As LeapValue
        Public Property MappingValue As LeapValue
            Get
                Return _mapping
            End Get
            Set(value As LeapValue)
                _mapping = value
                MappingType = _mapping.MappingType
            End Set
        End Property
    End Class

End Class
