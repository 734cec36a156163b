/*
 * Lets a user pick a table, and optionally a child table linked to it through card relations, then
 * browse that table's fields as a grouped tree and turn the chosen field into a LeapValue whose
 * Mapping is a JS path. The constructor resolves the services, wires the commands and the field
 * filter, then runs Init. Init loads the tables through a memory cache and the card relations,
 * then restores the input contract's selected mapping. Changing a table clears originalSource and
 * calls LoadFields, which refetches the fields (GetFields), filters them into TableFields
 * (ApplyFilters) and selects a field. Selecting a field computes its JS path and derives
 * _selectedMapping from it.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Content.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Robin.Common.MatterFields;
using ElriZa.Services;
using ElriZa.Services.ContentControls;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Extensions;
using ElriZa.Services.Jobs;
using ElriZa.Services.Logging;
using ElriZa.Services.Models;
using ElriZa.Services.Utils;
using ElriZa.Templates;
using ValbeLio.Api.Model;
using Microsoft.Extensions.Caching.Memory;
using Newtonsoft.Json;
using Prism.Commands;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;

namespace ElriZa.Robin.Common.JSPaths
{
    /// <summary>
    /// A user control used to display a tree view of js Paths.  
    /// There are two selector fields on this view;
    /// The displayed list of js paths will change depending on what the selector field
    /// dropdown lists are set to.
    /// </summary>
    public class JSPathsUserControlViewModel : BindableBase
    {
        #region const
        /// <summary>
        /// Item type of the tree's group nodes; ApplyFilters builds every group with it, and
        /// selecting a group selects its first child instead.
        /// </summary>
        private const string ITEMTYPE_GROUP = "Group";
        /// <summary>
        /// Item type of real field nodes; only these get a JS path built from their own
        /// LocalAlbeRel and can produce a LeapValue in GetSelectedMapping.
        /// </summary>
        private const string ITEMTYPE_FIELD = "Field";
        private readonly ElriZa.Services.Logging.ILogger _logger;
        /// <summary>
        /// Table service chosen in the constructor from the input contract's UseRenraRiaServices
        /// flag; used for tables, card relations and the default table.
        /// </summary>
        private readonly IZendaLioervice _zendaLioervice;
        private readonly IJSPathUserControlInputContract _jsPathUserControlInputContract;
        private readonly IMemoryCache _memoryCache;
        private readonly ILeapPathService _leapPathService;
        /// <summary>
        /// Unfiltered groups of the current table, built by GetFields and reused until a table
        /// change sets it to null; ApplyFilters derives TableFields from it without changing it.
        /// </summary>
        private List<FieldModel> originalSource;
        private ObservableCollection<ILeapTable> _tables;
        private Action<object> _onExpandedActionInViewModel;
        private ObservableCollection<ILeapTable> _childTables;
        /// <summary>
        /// SelectedTable swaps a table with this Id for the service's default table, and
        /// FindTableById maps DEFAULTFILE_TABLEID onto this Id.
        /// </summary>
        private const string CARD_TABLEID = "2";
        private const string DEFAULTFILE_TABLEID = "-3";
        #endregion

        #region Commands declare
        public DelegateCommand ParentTableSelectionChangedCommand { get; private set; }
        public DelegateCommand ChildTableSelectionChangedCommand { get; private set; }
        public DelegateCommand ShowHiddenChangedCommand { get; private set; }
        public DelegateCommand ExpandAllCommand { get; private set; }
        public DelegateCommand CollapseAllCommand { get; private set; }
        private Visibility _childTablesVisibility = Visibility.Collapsed;
        /// <summary>
        /// Relations between parent tables and their child cards, filled once in Init and searched
        /// by GetCardRelation when child tables are loaded.
        /// </summary>
        private List<ICardRelation> _cardRelations = new List<ICardRelation>();
        #endregion

        public JSPathsUserControlViewModel(IJSPathUserControlInputContract jSPathUserControlInputContract)
        {
            // The cast gives both branches the common IZendaLioervice type so the conditional
            // expression compiles.
            _zendaLioervice = jSPathUserControlInputContract.UseRenraRiaServices ? (IZendaLioervice)ServiceLocator.Resolve<IRenraRiaTableService>() : ServiceLocator.Resolve<INordeDorTableService>();
            _jsPathUserControlInputContract = jSPathUserControlInputContract;
            _memoryCache = ServiceLocator.Resolve<IMemoryCache>();
            _leapPathService = ServiceLocator.Resolve<ILeapPathService>();

            _logger = LoggerFactory.Create<JSPathsUserControlViewModel>();

            #region on expanded implementation

            ParentTableSelectionChangedCommand = new DelegateCommand(ExecuteParentTableSelectionChangedCommand);
            ChildTableSelectionChangedCommand = new DelegateCommand(ExecuteChildTableSelectionChangedCommand);
            ShowHiddenChangedCommand = new DelegateCommand(ExecuteShowHiddenChangedCommand);
            OnExpandedActionInViewModel = LoadFieldColumns;
            ExpandAllCommand = new DelegateCommand(() => ExpandOrCollapseAllGroups(true));
            CollapseAllCommand = new DelegateCommand(() => ExpandOrCollapseAllGroups(false));

            #endregion

            // _fieldsFilter must be set before Init runs, because Init reaches LoadFields, and
            // GetFields and ApplyFilters read it without a null check.
            _fieldsFilter = FieldsFilterFactory.GetFilter(_jsPathUserControlInputContract.Mode);
            // Init is started from the constructor, so tables, card relations and any preset
            // selection are loaded as part of constructing the view model; IsInitialised turns
            // true at Init's end.
            AsyncUtil.RunSync(async () => await Init());
        }

        /// <summary>
        /// Virtualizing is turned off only in the skeleton-fields and template-development modes.
        /// </summary>
        public bool AllowVirtualizing => _jsPathUserControlInputContract.Mode != InsertFieldsMode.AllowSkeletonFields && _jsPathUserControlInputContract.Mode != InsertFieldsMode.TemplateDevelopment;

        #region Parent tables
        public ObservableCollection<ILeapTable> Tables
        {
            get => _tables;
            set => SetProperty(ref _tables, value);
        }

        /// <summary>
        /// Callback the view calls when a node is expanded; the constructor sets it to
        /// LoadFieldColumns, which receives the expanded node as its sender.
        /// </summary>
        public Action<object> OnExpandedActionInViewModel
        {
            get => _onExpandedActionInViewModel;
            set => SetProperty(ref _onExpandedActionInViewModel, value);
        }

        /// <summary>
        /// Tables that are children of the selected parent table.
        /// Those children are also parents when it comes to enabling a 
        /// user to insert a js path from these parent.childTable references.
        /// </summary>
        public ObservableCollection<ILeapTable> ChildTables
        {
            get => _childTables;
            set => SetProperty(ref _childTables, value);
        }

        #endregion

        #region Table selection fields
        /// <summary>
        /// Table used to build JS paths and LeapValues. It is CurrentTable, except that a table
        /// whose Id is CARD_TABLEID is replaced by the service's default table. Field loading still
        /// uses CurrentTable, so fields come from the card table while paths and TableId come from
        /// the default table.
        /// </summary>
        public ILeapTable SelectedTable
        {
            get
            {
                var table = CurrentTable;
                if (table?.Id == CARD_TABLEID)
                {
                    table = _zendaLioervice.GetDefaultTable(_jsPathUserControlInputContract.ContentDevelopmentEnabled);
                }
                return table;
            }
        }

        /// <summary>
        /// The child table wins only when IsAChildTableSelected is true; otherwise the parent table
        /// is current.
        /// </summary>
        private ILeapTable CurrentTable => !IsAChildTableSelected() ? SelectedParentTable : SelectedChildTable;

        #region Parent table
        /// <summary>
        /// Selected parent table.
        /// </summary>
        private ILeapTable _selectedParentTable;
        public ILeapTable SelectedParentTable
        {
            get => _selectedParentTable;
            set
            {
                // SetProperty returns false when the same table is assigned again, so the fields
                // are reloaded only on a real change.
                if (SetProperty(ref _selectedParentTable, value))
                {
                    // Clearing the cache makes GetFields fetch the new table's fields; without
                    // this the previous table's fields would stay in the tree.
                    originalSource = null;
                    // Passing the current mapping lets LoadFields reselect the same field if the
                    // new table has it, and otherwise select the first field.
                    LoadFields(SelectedMapping);
                }
            }
        }
        #endregion

        #region Child table
        /// <summary>
        /// Selected child table. This is only valid for 2nd generation tables.
        /// </summary>
        private ILeapTable _selectedChildTable;
        public ILeapTable SelectedChildTable
        {
            get => _selectedChildTable;
            set
            {
                if (SetProperty(ref _selectedChildTable, value))
                {
                    originalSource = null;
                    LoadFields(SelectedMapping);
                }
            }
        }
        #endregion

        #region Field selection
        private FieldModel _selectedField;
        public FieldModel SelectedField
        {
            get => _selectedField;
            set
            {
                // A null value clears both the field and the mapping without computing a JS path.
                if (value == null)
                {
                    //for some reason setting _selectedField directly doesn't notify the treeview when
                    //the 'value' in the treeview is being nulled. 
                    SetProperty(ref _selectedField, null);
                    SetProperty(ref _selectedMapping, null);
                }
                else if (_selectedField != value)
                {
                    // A group node is never the selection: its first child is selected instead.
                    // ApplyFilters only creates groups with at least one child, so index 0 exists
                    // for the groups it builds.
                    var @field = value;
                    if (@field?.ItemType == ITEMTYPE_GROUP)
                        @field = @field.Children[0];

                    SelectedFieldChanged(@field);
                }
            }
        }

        /// <summary>
        /// The JS path is computed before the field is stored, because GetSelectedMapping copies
        /// localAlbeRel.JsPath into the LeapValue's Mapping. If the path cannot be built, for
        /// example because int.Parse meets a non-numeric FileOrder, the field is logged and removed
        /// from TableFields, and the first remaining field is tried. Each failure removes one
        /// field, so the retries end once a field succeeds or the tree is empty, which selects
        /// null.
        /// </summary>
        private void SelectedFieldChanged(FieldModel field)
        {
            try
            {
                SetFieldJsPath(SelectedTable, field, _jsPathUserControlInputContract.DocumentInfo.Token);

                SetProperty(ref _selectedField, field);
                // Assigned to the field directly rather than through SelectedMapping, whose setter
                // would call SetSelectedMapping and load the fields again.
                _selectedMapping = (_selectedField != null) ? GetSelectedMapping() : null;
                RaisePropertyChanged(nameof(SelectedField));
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                RemoveFieldModelById(field.SourceAlbeRel.Id);
                SelectFirstField();
            }
        }

        /// <summary>
        /// Builds the JS path in one of three ways. A field of a selected child table gets a path
        /// assembled here. Any other field gets its path from CalcSharedService, except on the
        /// critical-dates and custom-fields tables, where JsPath is left as it is. An item that is
        /// not of type Field takes its parent's LocalAlbeRel and fills its JsPath only while it is
        /// empty.
        /// </summary>
        private void SetFieldJsPath(ILeapTable leapTable, FieldModel fieldItem, string token)
        {
            if (fieldItem != null)
            {
                if (fieldItem.ItemType == ITEMTYPE_FIELD)
                {
                    var localAlbeRel = fieldItem.SourceAlbeRel as LocalAlbeRel;
                    if (localAlbeRel != null)
                    {
                        if (IsAChildTableSelected())
                        {
                            var parentTable = (LocalLeapTable)SelectedParentTable;
                            var childTable = (LocalLeapTable)SelectedChildTable;
                            // FileOrder is 1-based and the list index 0-based: FileOrder "2" gives
                            // [1]. The child index comes from the child's position among child
                            // tables with the same Id. The result has the form
                            // matter.<parent>List[1].<child>List[i].<PropertyName>.
                            var parentTableIndex = int.Parse(parentTable.FileOrder) - 1;
                            var childTableIndex = GetChildTableIndex(childTable);
                            var jsName = localAlbeRel.PropertyName;
                            localAlbeRel.JsPath = $"matter.{parentTable.JSName.ToCamelCase()}List[{parentTableIndex}].{childTable.JSName.ToCamelCase()}List[{childTableIndex}].{jsName}";
                        }
                        else
                        {
                            if (leapTable.TableName != LocalCriticalDatesTable.LocalCriticalDatesTableName
                                && leapTable.TableName != LocalCustomFieldsTable.CustomFieldsTableName)
                            {
                                // Unlike the child-table path, the FileOrder is passed as parsed,
                                // without subtracting 1. The last flag is true only when
                                // DocumentInfo is a TalveRexumentInfo that uses RenraRia services.
                                // Non-numeric FileOrder values make int.Parse throw, and
                                // SelectedFieldChanged catches that.
                                localAlbeRel.JsPath = CalcSharedService.GetJSPath(leapTable, localAlbeRel, int.Parse(leapTable.FileOrder), token, true, _jsPathUserControlInputContract.DocumentInfo is TalveRexumentInfo info && info.UseRenraRiaServices).Result;
                            }
                        }
                    }
                }
                else
                {
                    // The cast assumes such items hang under a field whose SourceAlbeRel is a
                    // LocalAlbeRel, as the column nodes added by LoadFieldColumns do.
                    var localAlbeRel = (LocalAlbeRel)fieldItem.Parent.SourceAlbeRel;
                    if (string.IsNullOrEmpty(localAlbeRel.JsPath))
                    {
                        localAlbeRel.JsPath = CalcSharedService.GetJSPath(leapTable, localAlbeRel, int.Parse(leapTable.FileOrder), token, true, _jsPathUserControlInputContract.DocumentInfo is TalveRexumentInfo info && info.UseRenraRiaServices).Result;
                    }
                }
            }
        }

        /// <summary>
        /// A child counts as selected only while the child dropdown is visible and the chosen entry
        /// has a non-empty Id. An entry with a null or empty Id means the parent table stays
        /// current.
        /// </summary>
        private bool IsAChildTableSelected()
        {
            if (ChildTablesVisibility == Visibility.Visible)
            {
                return !string.IsNullOrEmpty(SelectedChildTable?.Id);
            }
            return false;
        }

        /// <summary>
        /// Finds a child table's index within list of tables of the same type.
        /// </summary>
        /// <param name="table"></param>
        /// <returns></returns>
        private int GetChildTableIndex(ILeapTable table)
        {
            // Position among the child tables that share this Id, matched by FileOrder. For
            // example, with entries [blank, A(FileOrder 1), A(FileOrder 2)], the second A gives 1.
            // It gives -1 when no entry matches.
            return ChildTables.Where(a => a.Id == table.Id).ToList().FindIndex(a => a.FileOrder == table.FileOrder);
        }
        #endregion

        #region Filter selections
        private string _searchText;
        public string SearchText
        {
            get => _searchText;
            set
            {
                // Every assignment refilters the current fields, even when the text is unchanged.
                SetProperty(ref _searchText, value);
                ApplyFilters();
            }
        }
        private bool _showHidden;
        public bool ShowHidden
        {
            get => _showHidden;
            set
            {
                // Runs the current mapping through SetSelectedMapping again, which reloads the
                // fields and reselects the field. With no mapping it only clears the selection;
                // ShowHiddenChangedCommand reloads the fields in that case.
                SetProperty(ref _showHidden, value);
                SetSelectedMapping(_selectedMapping);
            }
        }
        #endregion

        #region Selected item
        private LeapValue _selectedMapping;
        public LeapValue SelectedMapping
        {
            get => _selectedMapping;
            set
            {
                // Mappings are compared by their JS path string, so a different LeapValue with the
                // same Mapping is ignored.
                if (_selectedMapping?.Mapping != value?.Mapping)
                {
                    SetSelectedMapping(value);
                }
            }
        }

        /// <summary>
        /// The order matters. The table is selected first, which may itself reload the fields; then
        /// the fields are loaded, and the field is found by FieldId. The stored mapping is then
        /// rebuilt from that field, so it holds the freshly computed JS path rather than the passed
        /// value. If no field matches, the mapping ends up null.
        /// </summary>
        private void SetSelectedMapping(LeapValue mapping)
        {
            if (mapping != null)
            {
                SelectTable(mapping);
                LoadFields(mapping);
                SelectedField = FindMapping(mapping);
                _selectedMapping = GetSelectedMapping();
            }
            else
            {
                SelectedField = null;
                _selectedMapping = null;
            }
        }

        /// <summary>
        /// Only a Field item backed by a LocalAlbeRel yields a LeapValue; groups, column nodes and
        /// other AlbeRel types give null. TableId, FileOrder and DocName come from SelectedTable,
        /// so the card table is recorded as the default table. The property name is capitalised for
        /// the title, for example "firstName" becomes "FirstName".
        /// </summary>
        private LeapValue GetSelectedMapping()
        {
            LeapValue leapValue = null;

            if (SelectedField?.ItemType == ITEMTYPE_FIELD)
            {
                if (SelectedField.SourceAlbeRel is LocalAlbeRel localAlbeRel)
                {
                    var displayName = ContentControlUtility.GetContentControlTitle(SelectedTable.DocName, SelectedTable.FileOrder, CapitaliseFirstLetter(localAlbeRel.PropertyName));

                    leapValue = new LeapValue()
                    {
                        TableId = SelectedTable.Id,
                        FieldId = localAlbeRel.Id,
                        FileOrder = SelectedTable.FileOrder,
                        MappingType = MappingType.JSPath,
                        Mapping = localAlbeRel.JsPath,
                        DataType = localAlbeRel.DataType,
                        DisplayName = displayName
                    };
                }
            }
            return leapValue;
        }
        #endregion

        /// <summary>
        /// Besides driving the view, this value gates IsAChildTableSelected, so hiding the dropdown
        /// also makes the parent table current.
        /// </summary>
        public Visibility ChildTablesVisibility
        {
            get => _childTablesVisibility;
            set => SetProperty(ref _childTablesVisibility, value);
        }
        #endregion

        #region Fields
        #region Viewmodel selections
        private List<FieldModel> _tableFields;
        /// <summary>
        /// Filtered tree bound to the view. Changes replace the whole list with a new one, so
        /// SetProperty sees a new reference and raises the notification.
        /// </summary>
        public List<FieldModel> TableFields
        {
            get => _tableFields;
            set => SetProperty(ref _tableFields, value);
        }
        #endregion
        #endregion

        private bool _isInitialised;
        /// <summary>
        /// False while Init is running and true once it has finished.
        /// </summary>
        public bool IsInitialised
        {
            get => _isInitialised;
            set => SetProperty(ref _isInitialised, value);
        }

        #region Localisations
        private string _cardTableResource;
        public string CardTableResource
        {
            get => _cardTableResource;
            set => SetProperty(ref _cardTableResource, value);
        }

        private string _searchFieldsResource;
        public string SearchFieldsResource
        {
            get => _searchFieldsResource;
            set => SetProperty(ref _searchFieldsResource, value);
        }

        private string _showHiddenFieldsResource;
        public string ShowHiddenFieldsResource
        {
            get => _showHiddenFieldsResource;
            set => SetProperty(ref _showHiddenFieldsResource, value);
        }

        private string _expandAllResource;
        public string ExpandAllResource
        {
            get => _expandAllResource;
            set => SetProperty(ref _expandAllResource, value);
        }

        private string _collapseAllResource;
        public string CollapseAllResource
        {
            get => _collapseAllResource;
            set => SetProperty(ref _collapseAllResource, value);
        }

        private string _tableResource;
        public string TableResource
        {
            get => _tableResource;
            set => SetProperty(ref _tableResource, value);
        }
        private string _searchResource;
        public string SearchResource
        {
            get => _searchResource;
            set => SetProperty(ref _searchResource, value);
        }
        #endregion
        #region implementation
        #region private methods
        #region execute methods
        private void SetLocalisationResources()
        {
            CardTableResource = LocalisationUtils.GetResource("jsPathsUserControl_TxtCardTable_Label");
            SearchFieldsResource = LocalisationUtils.GetResource("jsPathsUserControl_SearchFieldsPlaceholder_Label");
            ShowHiddenFieldsResource = LocalisationUtils.GetResource("jsPathsUserControl_TxtShowHiddenFields_Label");
            ExpandAllResource = LocalisationUtils.GetResource("jsPathsUserControl_DefaultContextMenu_ExpandAll_Label");
            CollapseAllResource = LocalisationUtils.GetResource("jsPathsUserControl_DefaultContextMenu_CollapseAll_Label");
            TableResource = LocalisationUtils.GetResource("jsPathsUserControl_TxtTable_Label");
            SearchResource = LocalisationUtils.GetResource("jsPathsUserControl_TxtSearch_Label");
        }

        /// <summary>
        /// Card relations are loaded before SelectTable runs, because SelectTable calls
        /// LoadChildTables, which searches _cardRelations. Setting ShowHidden first only clears the
        /// selection, since _selectedMapping is still null at that point. Without a preset mapping
        /// no table is selected, so no fields load until the user picks one.
        /// </summary>
        private async Task Init()
        {
            IsInitialised = false;
            SetLocalisationResources();

            var localTables = await GetTablesFromCache();

            Tables = new ObservableCollection<ILeapTable>(localTables);
            _cardRelations = await _zendaLioervice.GetCardRelations(_cardRelations, _jsPathUserControlInputContract.DocumentInfo.MatterId);
            if (Tables?.Count > 0)
            {
                ShowHidden = _jsPathUserControlInputContract.ShowHidden;
                if (_jsPathUserControlInputContract.SelectedMapping != null)
                {
                    SelectTable(_jsPathUserControlInputContract.SelectedMapping);
                    // isInitialLoad makes LoadFields put the found field's name into SearchText,
                    // which narrows the tree to matching fields.
                    LoadFields(_jsPathUserControlInputContract.SelectedMapping, true);
                }
            }

            IsInitialised = true;
        }

        /// <summary>
        /// The key includes the matter XML file's last write time, the serialized tables filter and
        /// the content-development flag. Editing the matter file, or changing either setting,
        /// therefore gives a new key and a fresh load instead of the cached tables.
        /// </summary>
        private string GenerateCacheKey(string matterId, TablesFilter tablesFilter, bool contentDevelopmentEnabled)
        {
            var lastModified = File.GetLastWriteTimeUtc(_leapPathService.MatterXmlPath(matterId)).ToString();
            var tablesFilterJson = JsonConvert.SerializeObject(tablesFilter);
            return $"ZendaLioCache_{matterId}_{lastModified}_{tablesFilterJson}_{contentDevelopmentEnabled}"; ;
        }

        private async Task<List<ILeapTable>> GetTablesFromCache()
        {
            var matterId = _jsPathUserControlInputContract.DocumentInfo.MatterId;
            var tablesFilter = TablesFilterFactory.GetFilter(_jsPathUserControlInputContract.Mode);
            bool contentDevelopmentEnabled = _jsPathUserControlInputContract.ContentDevelopmentEnabled;

            // cache key format: "ZendaLioCache_{matterId}_{lastModified}_{tablesFilterJson}_{contentDevelopmentEnabled}";         
            var cacheKey = GenerateCacheKey(matterId, tablesFilter, contentDevelopmentEnabled);
           
            // The service call runs only when the key is not cached; 30 is the lifetime argument
            // passed to CacheUtils.
            return await CacheUtils.GetOrSetInMemoryCache(_memoryCache, cacheKey, () => _zendaLioervice.GetZendaLio(matterId, contentDevelopmentEnabled, tablesFilter), 30);
        }

        /// <summary>
        /// Selects a parent table by ClassName, and does nothing when no table matches or the match
        /// is already selected. The SelectedParentTable setter already reloads the fields; the
        /// later LoadFields call loads them again with the input contract's original mapping, not
        /// the current SelectedMapping. The child dropdown is hidden but ChildTables is not
        /// cleared.
        /// </summary>
        public void SelectTable(string tableClassName)
        {
            var selectedParentTable = Tables?.FirstOrDefault(a => a.ClassName == tableClassName);

            if (selectedParentTable != null && SelectedParentTable != selectedParentTable)
            {
                SelectedParentTable = selectedParentTable;
                HideChildTableDropDownList();
                LoadFields(_jsPathUserControlInputContract.SelectedMapping);
            }
        }

        /// <summary>
        /// A relative JS path is parsed: the parent is found by its first JS name and file order,
        /// and the child by its second JS name and child index. Any other mapping is found by
        /// TableId and FileOrder. Setting SelectedParentTable reloads the fields before
        /// LoadChildTables decides whether the child dropdown is shown.
        /// </summary>
        private void SelectTable(LeapValue mapping)
        {
            if (mapping != null)
            {
                if (RelativeJsPathParser.IsRelative(mapping.Mapping))
                {
                    var parser = new RelativeJsPathParser(mapping.Mapping);
                    var table = FindTableByJsNameAndFileOrder(parser.JsName1, parser.FileOrder.ToString());
                    if (table != null)
                    {
                        SelectedParentTable = table;
                        LoadChildTables(SelectedParentTable);
                    }
                    // The child is only looked up when the path names one and a child list exists;
                    // FindChildTableByJsNameAndIndex returns null when the index is out of range.
                    if (parser.JsName2 != null && ChildTables != null)
                    {
                        SelectedChildTable = FindChildTableByJsNameAndIndex(parser.JsName2, parser.ChildIndex);
                    }
                }
                else
                {
                    var table = FindTableById(mapping.TableId, mapping.FileOrder);
                    if (table != null)
                    {
                        SelectedParentTable = table;
                        LoadChildTables(SelectedParentTable);
                    }
                }
            }

            // If nothing was resolved, the parent is reset to null; assigning null when it is
            // already null changes nothing, because SetProperty sees no change.
            if (CurrentTable == null)
            {
                SelectedParentTable = null;
            }
        }

        /// <summary>
        /// Finds a table via its jsName (first jsName as this is for parent tables)
        /// </summary>
        /// <param name="jsName"></param>
        /// <param name="fileOrderId"></param>
        /// <returns></returns>
        private ILeapTable FindTableByJsNameAndFileOrder(string jsName, string fileOrderId)
        {
            // Matches only objects whose exact type is LocalLeapTable, not subclasses, and
            // compares JS names case-insensitively through ToLower.
            return Tables.FirstOrDefault(a => a.GetType() == typeof(LocalLeapTable) && (((LocalLeapTable)a).JSName.ToLower() == jsName.ToLower() && a.FileOrder == fileOrderId));
        }

        /// <summary>
        /// Finds a child table via its jsName (second jsName as this is identifying a child table)
        /// </summary>
        /// <param name="jsName"></param>
        /// <param name="childIndex"></param>
        /// <returns></returns>
        private ILeapTable FindChildTableByJsNameAndIndex(string jsName, int childIndex)
        {
            // Entries with a blank JSName are skipped, and childIndex counts only among children
            // with the same JS name; an out-of-range index yields null.
            return ChildTables.Where(a => a.GetType() == typeof(LocalLeapTable) && (!string.IsNullOrWhiteSpace(((LocalLeapTable)a).JSName) && ((LocalLeapTable)a).JSName.ToLower() == jsName.ToLower())).ElementAtOrDefault(childIndex);
        }
        
        private ILeapTable FindTableById(string id, string fileOrder = null)
        {
            // Previously we were storing table id as -3 instead of using the correct id of 2 for Card table, making it as a patch
            if (id == DEFAULTFILE_TABLEID)
            {
                id = CARD_TABLEID;
            }
           
            // Only LocalLeapTable and LocalCriticalDatesTable entries can match. A null fileOrder
            // matches any file order, so the first table with the Id wins.
            return Tables?.FirstOrDefault(a => {
                if (a.GetType() == typeof(LocalLeapTable))
                {
                    bool status = ((LocalLeapTable)a).Id == id;
                    
                    if (status && fileOrder != null)
                    {
                        status = ((LocalLeapTable)a).FileOrder == fileOrder;
                    }
                    return status;
                }
                else if (a.GetType() == typeof(LocalCriticalDatesTable))
                {
                    bool status = ((LocalCriticalDatesTable)a).Id == id;
                    
                    if (status && fileOrder != null)
                    {
                        status = ((LocalCriticalDatesTable)a).FileOrder == fileOrder;
                    }
                    return status;
                }
                else
                {
                    return false;
                }
            });
        }

        /// <summary>
        /// Clears the old list and hides the dropdown when the parent is not exactly a
        /// LocalLeapTable, has no card id, or has no card relation. The card id is MatterCardId,
        /// falling back to CardId when MatterCardId is empty.
        /// </summary>
        private void LoadChildTables(ILeapTable parentTable)
        {
            if (ChildTables != null)
            {
                ChildTables?.Clear();
            }

            // This checks the parentTable argument, so only the parent table decides whether
            // child tables are shown.
            if (parentTable.GetType() != typeof(LocalLeapTable))
            {
                HideChildTableDropDownList();
                return;
            }

            var localParentTable = (LocalLeapTable)parentTable;

            var matterCardId = string.IsNullOrEmpty(localParentTable.MatterCardId) ? localParentTable.CardId : localParentTable.MatterCardId;
            if (string.IsNullOrEmpty(matterCardId))
            {
                HideChildTableDropDownList();
                return;
            }

            var cardRelation = GetCardRelation(localParentTable.Id, matterCardId);

            if (cardRelation == null)
            {
                HideChildTableDropDownList();
                return;
            }

            ChildTables = new ObservableCollection<ILeapTable>(GetChildTables(cardRelation));
            // A new LocalLeapTable is put at index 0 as the "no child" choice;
            // IsAChildTableSelected treats an entry without an Id as no selection.
            ChildTables.Insert(0, new LocalLeapTable());
            ShowChildTableDropDownList();
        }

        private void HideChildTableDropDownList()
        {
            ChildTablesVisibility = Visibility.Collapsed;
        }

        private void ShowChildTableDropDownList()
        {
            ChildTablesVisibility = Visibility.Visible;
        }

        private ICardRelation GetCardRelation(string tableId, string matterCardIdOrRecordId)
        {
            // Returns the first relation whose parent table Id and parent card id both match, or
            // null.
            return _cardRelations.FirstOrDefault(a => a.ParentTableId == tableId && a.ParentMatterCardId == matterCardIdOrRecordId);
        }

        /// <summary>
        /// Each child card is matched to a table by TableId and by card id. Non-definable cards
        /// match on MatterCardId, definable ones on CardId. Cards without a matching table are
        /// skipped.
        /// </summary>
        private IList<ILeapTable> GetChildTables(ICardRelation cardRelation)
        {
            List<ILeapTable> result = new List<ILeapTable>();

            foreach (ChildCardInfo childCardInfo in cardRelation.ChildMatterCards)
            {
                var childTable = Tables.FirstOrDefault(a => a.GetType() == typeof(LocalLeapTable) &&
                        (!childCardInfo.IsDefinable ? ((LocalLeapTable)a).MatterCardId == childCardInfo.MatterCardId && a.Id == childCardInfo.TableId :
                        ((LocalLeapTable)a).CardId == childCardInfo.MatterCardId && a.Id == childCardInfo.TableId));

                if (childTable != null)
                {
                    // we want to display the order number only if there are multiple child tables of that type
                    bool includeOrder = cardRelation.ChildMatterCards.Where(a => a.TableId == childTable.Id).Count() > 1;

                    // The table is copied so that renaming it for the dropdown does not change the
                    // shared entry in Tables.
                    var clonedChildtable = childTable.Copy() as LocalLeapTable;
                    if (includeOrder)
                    {
                        // Example: two child cards with the same TableId and orders 1 and 2 become
                        // "<BasicTableName> 1" and "<BasicTableName> 2". A single card keeps its
                        // BasicTableName.
                        clonedChildtable.TableName = $"{clonedChildtable.BasicTableName} {childCardInfo.Order}";
                    }
                    else
                    {
                        clonedChildtable.TableName = clonedChildtable.BasicTableName;
                    }

                    result.Add(clonedChildtable);
                }
            }
            return result;
        }

        private FieldsFilter _fieldsFilter;
        /// <summary>
        /// Replaces the allowed types with the expanded list from AllowedFieldDataTypes and
        /// refilters the cached fields without fetching them again.
        /// </summary>
        public void ApplyTypeFilter(string allowedType)
        {
            _fieldsFilter.AllowedTypes = AllowedFieldDataTypes(new string[] { allowedType });
            ApplyFilters();
        }
        /// <summary>
        /// If a mapping exists but no table is current, table selection is retried once. GetFields
        /// reuses originalSource unless a table change has cleared it. After filtering, the
        /// mapping's field is selected; if it was filtered out or is missing, the first field is
        /// selected. Without a mapping the first field is always selected.
        /// </summary>
        private void LoadFields(LeapValue mapping = null, bool isInitialLoad = false)
        {
            _logger.AddMethodName("LoadFields").ForContext("Current Table Name", CurrentTable?.TableName).ForContext("Mapping Display Name", mapping?.DisplayName).Debug("Started");
            var stopwatch = Stopwatch.StartNew();

            if (CurrentTable == null && mapping != null)
            {
                _logger.Debug("The CurrentTable is null, even though a non-null mapping exists. Retrying the table selection process");
                SelectTable(mapping);
            }
            if (CurrentTable != null)
            {
                originalSource = GetFields();
                ApplyFilters();

                if (mapping != null)
                {
                    SelectedField = FindMapping(mapping);
                    if (SelectedField == null)
                    {
                        SelectFirstField();
                    }
                    else if (SelectedField != null && isInitialLoad)
                    {
                        SearchText = SelectedField.Name;
                    }
                }
                else
                {
                    SelectFirstField();
                }
            }
            stopwatch.Stop();
            _logger.AddMethodName("LoadFields").AddElapsedMilliseconds(stopwatch.ElapsedMilliseconds).Debug("Finished");
        }

        /// <summary>
        /// Picks the first child of the first group, because groups cannot be selected. An empty
        /// tree clears the selection.
        /// </summary>
        private void SelectFirstField()
        {
            if (TableFields.Count > 0)
            {
                FieldModel field = TableFields[0];
                if (field.ItemType == ITEMTYPE_GROUP)
                    field = field.Children[0];

                SelectedField = field;
            }
            else
            {
                SelectedField = null;
            }
        }
        /// <summary>
        /// Searches the filtered TableFields, not originalSource, so a field hidden by the current
        /// filters is not found. Returns the first child whose AlbeRel Id equals the mapping's
        /// FieldId.
        /// </summary>
        private FieldModel FindMapping(LeapValue mapping)
        {
            FieldModel model = null;
            if (TableFields != null)
            {
                foreach (FieldModel group in TableFields)
                {
                    model = group.Children.Where(f => f.SourceAlbeRel.Id == mapping.FieldId).FirstOrDefault();
                    if (model != null)
                    {
                        break;
                    }
                }
            }
            else
            {
                _logger.Debug("TableFields is returning null");
            }
            return model;
        }
        /// <summary>
        /// Removes the field from every group that holds it. A group left with nothing but this
        /// field is dropped by building a new list, which notifies the view. Only the filtered tree
        /// changes: originalSource keeps the field, so the next ApplyFilters shows it again.
        /// </summary>
        private void RemoveFieldModelById(string fieldId)
        {
            List<FieldModel> groupsToRemove = new List<FieldModel>();
            if (TableFields != null)
            {
                foreach (FieldModel group in TableFields)
                {
                    FieldModel model = group.Children.Where(f => f.SourceAlbeRel.Id == fieldId).FirstOrDefault();
                    if (model != null)
                    {
                        if (group.Children.Count > 1)
                        {
                            group.Children.Remove(model);
                        }
                        else
                        {
                            groupsToRemove.Add(group);
                        }
                    }
                }
                if (groupsToRemove.Count > 0)
                {
                    TableFields = TableFields.Where(g => !groupsToRemove.Contains(g)).ToList();
                }
            }
            else
            {
                _logger.Debug("TableFields is returning null");
            }
        }

        /// <summary>
        /// Signature fields are either the only fields kept or all removed, depending on the
        /// filter. The result is stored in originalSource and returned from there on later calls.
        /// </summary>
        private List<FieldModel> GetFields()
        {
            _logger.AddMethodName("GetFields").ForContext("Current Table Name", CurrentTable?.TableName).Debug("Started");
            var stopwatch = Stopwatch.StartNew();

            if (originalSource == null)
            {
                IContext context = _jsPathUserControlInputContract.DocumentInfo.GetSessionContext();
                IEnumerable<IAlbeRel> fields = CurrentTable.GetAlbeRels(true, context, _jsPathUserControlInputContract.DocumentInfo.Token, _jsPathUserControlInputContract.ContentDevelopmentEnabled, _jsPathUserControlInputContract.DocumentInfo.MatterId, _jsPathUserControlInputContract.Mode, _jsPathUserControlInputContract.UseRenraRiaServices);

                if (_fieldsFilter.SignatureFieldsOnly)
                {
                    fields = fields?.Where(a => a.IsSignatureField());
                }
                else
                {
                    fields = fields?.Where(a => !a.IsSignatureField());
                }

                originalSource = fields.Convert(_fieldsFilter.HideColumns);
            }
            stopwatch.Stop();
            _logger.AddMethodName("GetFields").AddElapsedMilliseconds(stopwatch.ElapsedMilliseconds).Debug("Finished");
            return originalSource;
        }

        /// <summary>
        /// Fills an expanded field node with one child per column. The columns come from the field
        /// schema, or, when the schema gives none, from the field's value read from the matter
        /// after its JS path is set. Each column child gets Parent set, so SetFieldJsPath can
        /// resolve it through its parent. Senders that are not a FieldModel are ignored; errors are
        /// logged and shown.
        /// </summary>
        public void LoadFieldColumns(object sender)
        {
            try
            {
                if (sender is FieldModel)
                {
                    FieldModel fieldModel = (FieldModel)sender;
                    IAlbeRelListService fieldListService = ServiceLocator.Resolve<IAlbeRelListService>();

                    LocalAlbeRel localField = (LocalAlbeRel)fieldModel.SourceAlbeRel;
                    List<string> columns = fieldListService.GetFieldColumnsFromFieldSchema(localField.FieldSchema);

                    if (columns == null)
                    {
                        SetFieldJsPath(CurrentTable, fieldModel, _jsPathUserControlInputContract.DocumentInfo.Token);
                        IContext context = _jsPathUserControlInputContract.DocumentInfo.GetSessionContext();
                        var useRenraRiaServices = _jsPathUserControlInputContract.DocumentInfo is ITalveRexumentInfo info && info.UseRenraRiaServices;
                        string value = localField.GetValueFromMatter(context, _jsPathUserControlInputContract.DocumentInfo.Token, useRenraRiaServices);
                        
                        columns = fieldListService.GetFieldColumnsFromMatterValue(value);

                    }
                    // Existing children are cleared before the columns are added, so expanding a
                    // node again does not duplicate its columns.
                    fieldModel.Children.Clear();
                    if (columns != null)
                    {
                        foreach (string column in columns)
                        {
                            FieldModel tfm = new FieldModel();
                            tfm.Name = column;
                            fieldModel.Children.Add(tfm);
                            tfm.Parent = fieldModel;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex, "Docwise");
            }
        }

        public void ExecuteParentTableSelectionChangedCommand()
        {
            // Child tables are rebuilt from the table that is current after the change, and then
            // the fields are reloaded with the current mapping.
            LoadChildTables(CurrentTable);
            LoadFields(SelectedMapping);
        }
        public void ExecuteChildTableSelectionChangedCommand()
        {
            LoadFields(SelectedMapping);
        }
        public void ExecuteShowHiddenChangedCommand()
        {
            LoadFields(SelectedMapping);
        }

        /// <summary>
        /// Sets IsExpanded on each group in place, then assigns a new list so the view is notified.
        /// </summary>
        private void ExpandOrCollapseAllGroups(bool isExpanded)
        {
            if (_tableFields != null && _tableFields.Count > 0)
            {
                var result = _tableFields.Select(group =>
                {
                    group.IsExpanded = isExpanded;
                    return group;
                }).ToList();

                TableFields = result;
            }
        }

        /// <summary>
        /// Each group's children are filtered in this order: allowed data types, disallowed data
        /// types, search text, hidden flag. Groups left empty are dropped. Surviving groups are
        /// rebuilt as new expanded group nodes, so originalSource keeps its own groups and
        /// children. A null originalSource yields an empty tree.
        /// </summary>
        private void ApplyFilters()
        {
            List<FieldModel> filteredTableFields = new List<FieldModel>();

            if (originalSource != null)
            {
                foreach (FieldModel group in originalSource)
                {
                    IEnumerable<FieldModel> filteredChildrenFields = group.Children;
                    #region Filter by AllowedTypes

                    if (_fieldsFilter.AllowedTypes != null)
                    {
                        filteredChildrenFields = filteredChildrenFields
                                            .Where(tf => _fieldsFilter.AllowedTypes.Contains(tf.SourceAlbeRel.DataType))
                                            .ToList();
                    }

                    #endregion

                    #region Filter by DisallowedTypes

                    if (_fieldsFilter.DisallowedTypes != null)
                    {
                        filteredChildrenFields = filteredChildrenFields
                                            .Where(tf => !_fieldsFilter.DisallowedTypes.Contains(tf.SourceAlbeRel.DataType))
                                            .ToList();
                    }

                    #endregion

                    #region Filter by _searchText

                    if (!string.IsNullOrEmpty(_searchText))
                    {
                        //all words are contains case insensitive
                        Regex searchPattern = BuildSearchPattern(_searchText);
                        // The search matches the AlbeRel's Name, not the tree node's Name.
                        filteredChildrenFields = filteredChildrenFields
                                                .Where(tf => searchPattern.IsMatch(tf?.SourceAlbeRel.Name))
                                                .ToList();
                    }

                    #endregion

                    #region Filter by _showHidden
                    if (!ShowHidden)
                    {
                        filteredChildrenFields = filteredChildrenFields
                                                .Where(tf => !tf.IsHiddenField);
                    }

                    #endregion

                    ObservableCollection<FieldModel> filteredChildren = new ObservableCollection<FieldModel>(filteredChildrenFields);

                    if (filteredChildren.Count > 0)
                    {
                        FieldModel newGroup = new FieldModel()
                        {
                            ItemType = ITEMTYPE_GROUP,
                            Name = group.Name,
                            Children = filteredChildren,
                            IsExpanded = true
                        };

                        filteredTableFields.Add(newGroup);
                    }

                }
            }

            TableFields = filteredTableFields;
        }

        #endregion

        #region Process strings

        /// <summary>
        /// Builds regex which will find that each of the search words must appear in an item
        /// Supports quoted words with spaces. Automatically adds regex tokens.
        /// </summary>
        /// <param name="SearchText">The raw search text as typed by the user.</param>
        /// <returns>A regex which will find all the search words</returns>
        private Regex BuildSearchPattern(String SearchText)
        {
            // Example: the text tax "due date" gives the words "due date" and "tax". The pattern
            // becomes ^(?=.*due\ date)(?=.*tax).*$, which matches names containing both in any
            // order, ignoring case. Repeated spaces or an empty "" phrase add an empty word, whose
            // lookahead always matches.
            Regex phraseSearch = new Regex(@"""([^""]*)""");

            // first extract all quoted phrases
            SearchText = SearchText.Trim();
            var quotedPhrases = phraseSearch.Matches(SearchText);
            List<string> searchWords = new List<string>();
            const char QUOTE = '"';
            searchWords.AddRange(quotedPhrases.Cast<Match>().Select(m => m.Value.Trim(QUOTE).Trim()).ToList<string>());

            // then extract all remaining single words
            SearchText = phraseSearch.Replace(SearchText, string.Empty);
            searchWords.AddRange(SearchText.Trim().Split(' '));

            //all words are searched for case insensitive with .* around them
            string searchNoAccPattern = "^";
            foreach (string search in searchWords)
            {
                searchNoAccPattern = searchNoAccPattern + "(?=.*" + System.Text.RegularExpressions.Regex.Escape(search) + ")";
            }
            searchNoAccPattern += ".*$";

            return new Regex(searchNoAccPattern, RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// "String" also allows ShortText, LongText and Date, and "Number" also allows Date. For
        /// example, ["Number"] becomes ["Number", "Date"], and ["String"] becomes ["String",
        /// "ShortText", "LongText", "Date"].
        /// </summary>
        private string[] AllowedFieldDataTypes(string[] allowedTypes)
        {
            List<string> resultTypes = allowedTypes
                                        .Select(t => t.ToProperCase()).ToList();

            if (resultTypes.Contains("String"))
                resultTypes.AddRange(new List<string>() { "ShortText", "LongText", "Date" });

            if (resultTypes.Contains("Number") && !resultTypes.Contains("Date"))
                resultTypes.Add("Date");

            return resultTypes.ToArray();
        }
        /// <summary>
        /// Null, empty or whitespace input comes back unchanged; otherwise only the first character
        /// is upper-cased and the rest is kept.
        /// </summary>
        private static string CapitaliseFirstLetter(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
            {
                return input;
            }
            else
            {
                return char.ToUpper(input[0]) + input.Substring(1);
            }
        }
        #endregion
        #endregion
        #endregion
    }
}
