/*
 * Backs the multiple-print dialog, where the user picks one file type and ticks the cards under
 * it. Init loads the file types for the context's matter and selects the first one by name. Every
 * assignment to SelectedFileType rebuilds Entities with all cards ticked. OK checks that a file
 * type and at least one ticked card exist, writes them into Output as an XML element and publishes
 * a true close event; cancel publishes false.
 */
using ElriZa.Robin.Common;
using ElriZa.Robin.Common.CustomMessageBox;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Xml.Linq;
using Prism.Ioc;
using ElriZa.Robin.Common.Localisation;

namespace ElriZa.Robin.MultiplePrint
{
    public class MultiplePrintWindowViewModel : BindableBase
    {
        #region Variables
        private readonly IEventAggregator _eventAggregator;
        private readonly ICardService _cardService;
        private readonly IContext _context;
        private List<TableCardInfo> _fileTypes;
        private ObservableCollection<CardEntity> _entities;
        private TableCardInfo _selectedFileType;
        private List<CardEntity> _selectedEntities;
        private string _headerText;
        private string _fileTypesColumnHeaderLabel;
        private string _entitiesColumnHeaderLabel;
        private string _cancelButtonLabel;
        private string _okButtonLabel;
        #endregion

        #region Public Properties
        public MultiplePrintOutput Output { get; set; }
        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        #endregion

        #region Constructors
        /// <summary>
        /// Init is started through the Await extension before the labels are set.
        /// </summary>
        public MultiplePrintWindowViewModel(IEventAggregator eventAggregator, IContext context)
        {
            _eventAggregator = eventAggregator;
            _cardService = ServiceLocator.Resolve<ICardService>();
            _context = context;
            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            Init().Await();
            SetLocalisationResources();
        }

        #endregion
        #region Private Methods
        private void ExecuteOkCommand()
        {
            if (Validate())
            {
                Output = new MultiplePrintOutput();
                Output.MultiplePrintXML = new XElement("MultiplePrint");
                // Produces a flat element. For example, with table id 7 and two ticked cards, A
                // with sequence 1 and B with sequence 2, the children are File_Code 7, Card_GUID
                // A, Card_DisplaySequence 1, Card_GUID B, Card_DisplaySequence 2, in Entities
                // order. A reader must pair each GUID with the sequence that follows it.
                Output.MultiplePrintXML.Add(new XElement("File_Code", SelectedFileType.Table_TableId));
                foreach (CardEntity entity in SelectedEntities)
                {

                    Output.MultiplePrintXML.Add(new XElement("Card_GUID", entity.Id));
                    Output.MultiplePrintXML.Add(new XElement("Card_DisplaySequence", entity.DisplaySequence));
                }
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
        }



        /// <summary>
        /// Returns false and shows a stop box when no file type is selected or no card is ticked.
        /// It also stores the ticked cards in SelectedEntities, which ExecuteOkCommand then reads,
        /// so it must run before the XML is built.
        /// </summary>
        private bool Validate()
        {
            if (SelectedFileType == null)
            {
                CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
                {
                    WindowTitle = _context.WindowTitle,
                    Message = LocalisationUtils.GetResource("customMessageBox_SelectFileType_Message"),
                    Button = CustomMessageBoxButton.OK,
                    Icon = MessageBoxImage.Stop
                });
                return false;
            }
            SelectedEntities = GetSelectedEntities();
            // A null Entities gives null here, the null-conditional comparison is then false, and
            // control falls through to the message.
            if (SelectedEntities?.Count > 0)
                return true;

            CustomMessageBoxWindow.ShowCustomMessageBox(new CustomMessageBoxInput()
            {
                WindowTitle = _context.WindowTitle,
                Message = LocalisationUtils.GetResource("customMessageBox_SelectEntity_Message"),
                Button = CustomMessageBoxButton.OK,
                Icon = MessageBoxImage.Stop
            });
            return false;
        }


        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        private async Task Init()
        {
            // If the service returns null, SelectedFileType is never assigned, Entities stays null
            // and OK stops at the file-type message. An empty list gives a null selection, which
            // still builds an empty Entities.
            FileTypes = await _cardService.GetPersonCardList(_context.MatterId);
            // Sorting a copy picks the alphabetically first file type without reordering FileTypes
            // itself; the window sorts the displayed list separately.
            if (FileTypes != null)
                SelectedFileType = FileTypes.OrderBy(ft => ft.Name).ToList().FirstOrDefault();
        }

        /// <summary>
        /// Replaces Entities with a fresh collection, so any unticking done under an earlier file
        /// type is lost. Every card starts ticked; a file type with three cards, for example, gives
        /// three ticked rows.
        /// </summary>
        private void SetCardEntities()
        {
            Entities = new ObservableCollection<CardEntity>();
            if (SelectedFileType != null)
            {
                foreach (CardInfo cardInfo in SelectedFileType.CardInfoList)
                {
                    Entities.Add(new CardEntity() { Id = cardInfo.CardId, EntityName = cardInfo.Name, DisplaySequence = cardInfo.DisplaySequence, IsChecked = true });
                }
            }
        }

        /// <summary>
        /// Reads Entities into a local once and returns the ticked rows in collection order, or
        /// null when no collection exists yet.
        /// </summary>
        private List<CardEntity> GetSelectedEntities()
        {
            ObservableCollection<CardEntity> entities = Entities;
            if (entities == null)
                return null;
            return entities.Where(entity => entity.IsChecked).ToList();
        }

        private void SetLocalisationResources()
        {
            #region Labels
            HeaderText = LocalisationUtils.GetResource("multiplePrintWindow_HeaderText_Label");
            FileTypesColumnHeaderLabel = LocalisationUtils.GetResource("multiplePrintWindow_FileTypesColumnHeader_Label");
            EntitiesColumnHeaderLabel = LocalisationUtils.GetResource("multiplePrintWindow_EntitiesColumnHeader_Label");
            CancelButtonLabel = LocalisationUtils.GetResource("multiplePrintWindow_CancelButton_Label");
            OKButtonLabel = LocalisationUtils.GetResource("multiplePrintWindow_OKButton_Label");
            #endregion
        }

        #endregion
        #region Public Properties

        public List<TableCardInfo> FileTypes
        {
            get { return _fileTypes; }
            set { SetProperty(ref _fileTypes, value); }
        }

        public ObservableCollection<CardEntity> Entities
        {
            get { return _entities; }
            set { SetProperty(ref _entities, value); }
        }

        public TableCardInfo SelectedFileType
        {
            get { return _selectedFileType; }
            set
            {
                // SetCardEntities runs even when SetProperty reports no change, so assigning the
                // same file type again also resets every tick.
                SetProperty(ref _selectedFileType, value);
                SetCardEntities();
            }
        }


        /// <summary>
        /// Filled by Validate on OK, not by the view.
        /// </summary>
        public List<CardEntity> SelectedEntities
        {
            get { return _selectedEntities; }
            set { SetProperty(ref _selectedEntities, value); }
        }

        public string HeaderText
        {
            get { return _headerText; }
            set { SetProperty(ref _headerText, value); }
        }

        public string FileTypesColumnHeaderLabel
        {
            get { return _fileTypesColumnHeaderLabel; }
            set { SetProperty(ref _fileTypesColumnHeaderLabel, value); }
        }

        public string EntitiesColumnHeaderLabel
        {
            get { return _entitiesColumnHeaderLabel; }
            set { SetProperty(ref _entitiesColumnHeaderLabel, value); }
        }

        public string CancelButtonLabel
        {
            get { return _cancelButtonLabel; }
            set { SetProperty(ref _cancelButtonLabel, value); }
        }

        public string OKButtonLabel
        {
            get { return _okButtonLabel; }
            set { SetProperty(ref _okButtonLabel, value); }
        }
        #endregion
    }

    /// <summary>
    /// One card row: Id and DisplaySequence go into the output XML unchanged, and IsChecked decides
    /// whether the row is included.
    /// </summary>
    public class CardEntity
    {
        public string Id { get; set; }
        public string EntityName { get; set; }
        public string DisplaySequence { get; set; }
        public bool IsChecked { get; set; }
    }
}
