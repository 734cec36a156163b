/*
 * Backs a dialog in which the user picks an existing table reference and a replacement, then
 * returns the choice as a Replacement XML element. The constructor resolves the table list
 * service, wires the OK and Cancel commands, loads the localised labels and builds a "(Clear)"
 * placeholder entry. InitData must complete before a selection is made, because the SelectedOldRef
 * setter edits the new-reference list in place. OK validates the two selections, fills Output and
 * publishes CloseWindowEvent with true. Cancel publishes it with false and leaves Output unset.
 */
namespace ElriZa.Robin.ReplaceReferences
{
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.Threading.Tasks;
    using System.Windows;
    using System.Xml.Linq;

    using ElriZa.Services.Contracts;
    using ElriZa.Services.Contracts.Models;
    using ElriZa.Services.DI;
    using ElriZa.Robin.Common;
    using ElriZa.Robin.Common.CustomMessageBox;
    using ElriZa.Robin.Common.Localisation;

    using Prism.Commands;
    using Prism.Events;
    using Prism.Mvvm;

    public class ReplaceReferencesWindowViewModel : BindableBase
    {
        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }

        private readonly IEventAggregator _eventAggregator;

        private readonly ITableListService _tableListService;
        private readonly IContext _context;
        /// <summary>
        /// Shared placeholder offered as a replacement only while the selected old reference passes
        /// TableIsDefault; the same instance is added and removed, so Remove can find it by
        /// reference.
        /// </summary>
        private readonly TableInfo _clearTableInfo;
        private ObservableCollection<TableInfo> _oldRefs;
        private ObservableCollection<TableInfo> _newRefs;
        private TableInfo _selectedOldRef;
        private TableInfo _selectedNewRef;
        private string _titleResource;
        private string _oldRefHeaderResource;
        private string _newRefHeaderResource;
        private string _okResource;
        private string _cancelResource;

        public ReplaceReferencesWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            // The table service comes from the service locator rather than the constructor, unlike
            // the event aggregator and context.
            _tableListService = ServiceLocator.Resolve<ITableListService>();
            _context = context;
            this.InitCommands();
            this.SetLocalisationResources();

            // Gives the placeholder the same attributes that ExecuteOkCommand reads, so choosing
            // "(Clear)" yields empty New_File_Code and New_File_Order elements instead of a failed
            // attribute lookup.
            XElement clearTableXml = new XElement("Table");
            clearTableXml.SetAttributeValue("ID", string.Empty);
            clearTableXml.SetAttributeValue("DisplaySequence", string.Empty);
            clearTableXml.SetAttributeValue("TableName", string.Empty);

            _clearTableInfo = new TableInfo { TableName = "(Clear)", TableXML = clearTableXml };
        }

        public ReplaceReferencesOutput Output { get; set; }

        public ObservableCollection<TableInfo> OldRefs
        {
            get => this._oldRefs;
            set => this.SetProperty(ref this._oldRefs, value);
        }

        public ObservableCollection<TableInfo> NewRefs
        {
            get => this._newRefs;
            set => this.SetProperty(ref this._newRefs, value);
        }

        public TableInfo SelectedOldRef
        {
            get => this._selectedOldRef;
            // Besides storing the value, keeps the "(Clear)" entry in NewRefs only while the old
            // reference is a default table; a null selection counts as non-default and removes it.
            set
            {
                this.SetProperty(ref this._selectedOldRef, value);
                if (this.TableIsDefault(value))
                {
                    // Throws if NewRefs has not been loaded yet, since _newRefs is still null
                    // before InitData runs.
                    this._newRefs.Add(this._clearTableInfo);
                    this.NewRefs = this._newRefs;
                }
                else
                {
                    this._newRefs.Remove(this._clearTableInfo);
                    this.NewRefs = this._newRefs;
                }
            }
        }

        public TableInfo SelectedNewRef
        {
            get => this._selectedNewRef;
            set => this.SetProperty(ref this._selectedNewRef, value);
        }

        public string TitleResource
        {
            get => this._titleResource;
            set => this.SetProperty(ref this._titleResource, value);
        }

        public string OldRefHeaderResource
        {
            get => this._oldRefHeaderResource;
            set => this.SetProperty(ref this._oldRefHeaderResource, value);
        }

        public string NewRefHeaderResource
        {
            get => this._newRefHeaderResource;
            set => this.SetProperty(ref this._newRefHeaderResource, value);
        }

        public string OkResource
        {
            get => this._okResource;
            set => this.SetProperty(ref this._okResource, value);
        }

        public string CancelResource
        {
            get => this._cancelResource;
            set => this.SetProperty(ref this._cancelResource, value);
        }

        private void InitCommands()
        {
            this.OkCommand = new DelegateCommand(this.ExecuteOkCommand);
            this.CancelCommand = new DelegateCommand(this.ExecuteCancelCommand);
        }

        private void SetLocalisationResources()
        {
            this.TitleResource = LocalisationUtils.GetResource("replaceReferencesWindow_Title");
            this.OldRefHeaderResource = LocalisationUtils.GetResource("replaceReferencesWindow_OldRefHeader_Label");
            this.NewRefHeaderResource = LocalisationUtils.GetResource("replaceReferencesWindow_NewRefHeader_Label");
            this.OkResource = LocalisationUtils.GetResource("replaceReferencesWindow_OKButton_Label");
            this.CancelResource = LocalisationUtils.GetResource("replaceReferencesWindow_CancelButton_Label");
        }

        private void ExecuteOkCommand()
        {
            // A failed validation has already shown an error box, so the dialog simply stays open.
            if (this.Validate())
            {
                this.Output = new ReplaceReferencesOutput();
                this.Output.ReplacementXml = new XElement("Replacement");
                // Each table XML must carry ID and DisplaySequence attributes; Value on a missing
                // attribute would throw here.
                this.Output.ReplacementXml.Add(new XElement("Current_File_Code", this.SelectedOldRef.TableXML.Attribute("ID").Value));
                this.Output.ReplacementXml.Add(new XElement("Current_File_Order", this.SelectedOldRef.TableXML.Attribute("DisplaySequence").Value));
                this.Output.ReplacementXml.Add(new XElement("New_File_Code", this.SelectedNewRef.TableXML.Attribute("ID").Value));
                this.Output.ReplacementXml.Add(new XElement("New_File_Order", this.SelectedNewRef.TableXML.Attribute("DisplaySequence").Value));
                // DocTableName is optional: when absent, the null content produces an empty
                // New_Doc_Table_Name element.
                this.Output.ReplacementXml.Add(new XElement("New_Doc_Table_Name", this.SelectedNewRef.TableXML.Attribute("DocTableName")?.Value));

                // The true payload tells the listener that Output holds a result.
                this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
        }

        private bool Validate()
        {
            // Both lists must have a selection. Any table, including the "(Clear)" placeholder,
            // passes; the pair is not checked for being the same table.
            if (this.SelectedOldRef == null || this.SelectedNewRef == null)
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput
                {
                    WindowTitle = _context.WindowTitle,
                    Message = LocalisationUtils.GetResource("customMessageBox_SelectValidFileRef_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Error
                });
                return false;
            }

            return true;
        }

        private void ExecuteCancelCommand()
        {
            // Publishes false and leaves Output null, so a caller can tell cancellation from a
            // confirmed choice.
            this._eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        /// <summary>
        /// Fetches the matter's tables twice, once for each list, so each list holds its own
        /// collection. NewRefs is set before OldRefs. DataLoadedEvent is published only after both
        /// are assigned.
        /// </summary>
        public async Task InitData()
        {
            List<TableInfo> tables = await this._tableListService.GetTables(this._context.MatterId);
            this.NewRefs = new ObservableCollection<TableInfo>(tables);

            tables = await this._tableListService.GetTables(this._context.MatterId);
            this.OldRefs = new ObservableCollection<TableInfo>(tables);

            this._eventAggregator.GetEvent<DataLoadedEvent>().Publish();
        }

        /// <summary>
        /// Exact string comparison of the ID attribute against "-3". Null returns false. A non-null
        /// table whose XML lacks an ID attribute would throw.
        /// </summary>
        private bool TableIsDefault(TableInfo table)
        {
            return table != null && table.TableXML.Attribute("ID").Value.Equals("-3");
        }
    }
}
