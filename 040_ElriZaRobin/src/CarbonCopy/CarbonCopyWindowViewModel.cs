/*
 * Backs a window where the user picks cards from a two-level tree of tables and their cards, then
 * turns the picks into a CC value string. Init loads the matter's cards through the card service
 * and maps them to selectable models with AutoMapper. It also pre-checks cards whose CardId
 * appears in the context's SelectedCards. Selection changes from the view arrive through
 * SelectionChangedCommand and keep SelectedCards in step with each node's IsSelected flag. OK
 * requires at least one card, asks the CC service for the value string, fills Output and publishes
 * CloseWindowEvent with true; Cancel publishes false.
 */
using AutoMapper;
using ElriZa.Robin.CarbonCopy.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Services;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.DI;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Prism.Commands;
using Prism.Events;
using Prism.Mvvm;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Robin.CarbonCopy
{
    public class CarbonCopyWindowViewModel : BindableBase
    {
        readonly private ILogger _logger;
        readonly private ICardService _cardService;
        readonly private ICCService _ccService;
        readonly private IContext _context;
        readonly private IMapper _mapper;
        readonly private IEventAggregator _eventAggregator;
        /// <summary>
        /// Top-level table nodes; each one's CCCardInfoList is filled in Init, not by the outer
        /// mapping.
        /// </summary>
        private List<CCTableCardInfo> _cardsList;
        private string _cancelButtonLabel;
        private string _okButtonLabel;

        public DelegateCommand OkCommand { get; private set; }
        public DelegateCommand CancelCommand { get; private set; }
        public DelegateCommand<object> SelectionChangedCommand { get; private set; }

        public CarbonCopyWindowViewModel(IContext context, IEventAggregator eventAggregator, IMapper mapper)
        {
            _logger = LoggerFactory.Create<CarbonCopyWindowViewModel>();
            // The services come from ServiceLocator rather than the constructor, so they must be
            // registered there before this view model is created.
            _cardService = ServiceLocator.Resolve<ICardService>();
            _ccService = ServiceLocator.Resolve<ICCService>();
            _mapper = mapper;
            _context = context;
            _eventAggregator = eventAggregator;

            OkCommand = new DelegateCommand(ExecuteOkCommand);
            CancelCommand = new DelegateCommand(ExecuteCancelCommand);
            SelectionChangedCommand = new DelegateCommand<object>(ExecuteSelectionChangedCommand);

            Init().Await();
        }

        /// <summary>
        /// Stays null until the OK command gets past validation and the CC service call.
        /// </summary>
        public CarbonCopyOutput Output{ get; set;}

        public List<CCTableCardInfo> CardsList
        {
            get
            {
                return _cardsList;
            }
            set
            {
                SetProperty(ref _cardsList, value);
            }
        }

        public string CancelButtonLabel
        {
            get
            {
                return _cancelButtonLabel;
            }
            set
            {
                SetProperty(ref _cancelButtonLabel, value);
            }
        }

        public string OKButtonLabel
        {
            get
            {
                return _okButtonLabel;
            }
            set
            {
                SetProperty(ref _okButtonLabel, value);
            }
        }

        /// <summary>
        /// Null until the first card is checked. It holds the tree's own CCCardInfo objects, so an
        /// uncheck removes the same instance that was added.
        /// </summary>
        public List<CardInfo> SelectedCards { get; set; }

        public async Task Init()
        {
            var cardsList = await _cardService.GetPersonCardList(_context.CurrentDocumentInfo.MatterId);
            CardsList = _mapper.Map<List<TableCardInfo>, List<CCTableCardInfo>>(cardsList);
            foreach (var tableCard in CardsList)
            {
                // Builds the selectable child models for this table from its plain CardInfoList.
                tableCard.CCCardInfoList = _mapper.Map<List<CardInfo>, List<CCCardInfo>>(tableCard.CardInfoList);
                foreach (var ccCard in tableCard.CCCardInfoList)
                {
                    // Pre-checks the card from the context's earlier selection and adds it to
                    // SelectedCards once.
                    ccCard.IsSelected = IsAlreadySelected(ccCard);
                    if (ccCard.IsSelected)
                    {
                        if (SelectedCards == null)
                        {
                            SelectedCards = new List<CardInfo>();
                        }
                        if (!SelectedCards.Contains(ccCard))
                        {
                            SelectedCards.Add(ccCard);
                        }
                    }
                }
                var selectedCardCount = tableCard.CCCardInfoList.Where(c => c.IsSelected).Count();
                // The table is ticked only when all its cards are. For example, 3 cards with 2
                // checked gives false and 3 checked gives true; a table with no cards gives 0 ==
                // 0, so true.
                tableCard.IsSelected = selectedCardCount == tableCard.CCCardInfoList.Count;
                CancelButtonLabel = LocalisationUtils.GetResource("carbonCopyWindow_CancelButton_Label");
                OKButtonLabel = LocalisationUtils.GetResource("carbonCopyWindow_OKButton_Label");
            }
        }

        private bool IsAlreadySelected(CCCardInfo card)
        {
            // Matches by CardId, not by reference, because the mapped cards are new instances.
            // Returns false when the context has no selection.
            return _context.SelectedCards != null && _context.SelectedCards.Where(c => c.CardId == card.CardId).FirstOrDefault() != null ? true : false;
        }

        private async void ExecuteOkCommand()
        {
            try
            {
                // Throws when nothing is selected. The catch below logs the error and shows it, so
                // Output stays unset and no close event is published.
                Validate();
                Output = new CarbonCopyOutput();
                Output.CCValueString = await _ccService.GetCCValues(this.SelectedCards, _context.CurrentDocumentInfo);
                Output.SelectedCards = this.SelectedCards;
                // A payload of true signals that the user confirmed and Output is filled.
                _eventAggregator.GetEvent<CloseWindowEvent>().Publish(true);
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                ErrorHandlerUtils.ShowUnexpectedError(ex);
            }
        }

        private void Validate()
        {
            if (SelectedCards == null || SelectedCards.Count == 0)
            {
                throw new ApplicationException(LocalisationUtils.GetResource("messageBox_SelectCard_Error"));
            }
        }

        private void ExecuteCancelCommand()
        {
            _eventAggregator.GetEvent<CloseWindowEvent>().Publish(false);
        }

        /// <summary>
        /// Dispatches on the node's runtime type; any other object is ignored.
        /// </summary>
        private void ExecuteSelectionChangedCommand(object selectedNode)
        {
            if (selectedNode is CCCardInfo)
            {
                SelectCardNode(selectedNode as CCCardInfo);
            }
            else if (selectedNode is CCTableCardInfo)
            {
                SelectTableNode(selectedNode as CCTableCardInfo);
            }
        }

        /// <summary>
        /// Reads the node's current IsSelected instead of toggling it, so the flag must already
        /// hold the new state. Afterwards every table's tick is recomputed; for example, unchecking
        /// one card of a fully checked table clears that table's tick.
        /// </summary>
        private bool SelectCardNode(CCCardInfo ccNode)
        {
            //Change selection status for the selected node.
            if (ccNode.IsSelected)
            {
                if (SelectedCards == null)
                {
                    SelectedCards = new List<CardInfo>();
                }
                if (!SelectedCards.Contains(ccNode))
                {
                    SelectedCards.Add(ccNode);
                }
            }
            else
            {
                SelectedCards?.Remove(ccNode);
            }

            ChangeCheckAllState(CardsList);
            return ccNode.IsSelected;
        }

        /// <summary>
        /// Copies the table's own flag to each of its cards and adds or removes each card in
        /// SelectedCards to match. Only this table's children change; cards with the same CardId in
        /// other tables keep their state.
        /// </summary>
        private bool SelectTableNode(CCTableCardInfo tableCard)
        {
            //Change selection status for all card entries.
            foreach (var cardEntry in tableCard.CCCardInfoList)
            {
                cardEntry.IsSelected = tableCard.IsSelected;
                if (cardEntry.IsSelected)
                {
                    if (SelectedCards == null)
                    {
                        SelectedCards = new List<CardInfo>();
                    }
                    if (!SelectedCards.Contains(cardEntry))
                    {
                        SelectedCards.Add(cardEntry);
                    }
                }
                else
                {
                    SelectedCards?.Remove(cardEntry);
                }
            }
            return tableCard.IsSelected;
        }

        private void TraverseTreeAndSelectAllSameCardInstances(List<CCTableCardInfo> ccTableCardEntries, List<CardInfo> selectedCards, bool selected)
        {
            //Change selection status for all cards which are already displayed and selected.
            foreach (var tableCard in ccTableCardEntries)
            {
                var sameCardEntries = tableCard.CCCardInfoList.Where(c => (selectedCards?.Count == 0 || selectedCards.Where(sc => sc.CardId == c.CardId)?.Count() > 0 ? true : false));
                foreach (var cardEntry in sameCardEntries.AsEnumerable())
                {
                    cardEntry.IsSelected = selected;
                }
                var selectedCardCount = tableCard.CCCardInfoList.Where(c => c.IsSelected).Count();
                tableCard.IsSelected = selectedCardCount == tableCard.CCCardInfoList.Count;
            }
        }

        /// <summary>
        /// Recomputes each table's tick as "all children checked", using the same rule as Init.
        /// </summary>
        private void ChangeCheckAllState(List<CCTableCardInfo> ccTableCardInfos)
        {
            foreach (var tableCardInfo in ccTableCardInfos)
            {
                var selectedCount = tableCardInfo.CCCardInfoList.Where(c => c.IsSelected).Count();
                tableCardInfo.IsSelected = selectedCount == tableCardInfo.CCCardInfoList.Count;
            }
        }
    }

    /// <summary>
    /// A plain holder for the current document, the previously chosen cards and the window title;
    /// the view model reads the first two.
    /// </summary>
    public class Context : IContext
    {
        public TalveRexumentInfo CurrentDocumentInfo { get; set; }
        public List<CardInfo> SelectedCards { get; set; }
        public string WindowTitle { get; set; }
    }

    /// <summary>
    /// The payload is true when the window closes through OK and false when it closes through
    /// Cancel.
    /// </summary>
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
}
