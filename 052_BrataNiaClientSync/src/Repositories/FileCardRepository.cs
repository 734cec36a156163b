/*
 * Stores cards as XML files under the current context's card folder, with each card's Persons
 * element split off into its own person-list file, and uses the Send subfolder as a change queue
 * that is read back. Card-list updates go to two places: the SQLite card and card-person
 * repositories first, then CardList.xml. GetFromChangeQueue returns the oldest queued file and
 * records its path on the card, and RemoveFromChangeQueue later uses that path to delete it. Badly
 * named or malformed queue files are moved into a Poison subfolder. A single-entry update can also
 * write a copy of the entry into the list-update folder and enqueue a file-change message to the
 * communicator.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Model;
using BrataNia.Common;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;


namespace BrataNia.Client.Sync.Repositories
{
    internal class FileCardRepository : ICardRepository
    {
        private readonly ILog _log;
        /// <summary>
        /// Resolved from the object builder at construction and used only to enqueue a file-change
        /// message after a list-update file has been written.
        /// </summary>
        private readonly INordeDorCommunicator _nordeDorCommunicator;

        /// <summary>
        /// Each instance owns its own SQLite repositories, and card-list writes reach them before
        /// CardList.xml is touched.
        /// </summary>
        private readonly ICardRepository _sqliteCardRepo = new SQLiteCardRepository();
        private readonly ICardPersonRepository _sqliteCardPersonRepo = new SQLiteCardPersonRepository();

        public FileCardRepository()
        {
            _log = LogManager.GetLogger("FileCardRepository");
            _nordeDorCommunicator = ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
        }

        public void Save(Card card)
        {
            var logger = LogManager.GetLogger("FileCardRespository");
            logger.Debug($"Save card {card.CardGuid}");

            // Order matters: PullOutPersons detaches the Persons element from card.Data, so the
            // card file written next holds no person data. The caller's card is changed by this
            // call.
            PullOutPersons(card);
            SaveToFile(card);
        }

        private static void PullOutPersons(Card card)
        {
            var persons = card.Data.Find("Persons");
            if (persons == null) return;

            persons.Remove();
            var fileName = Path.Combine(CardFolder, $"{card.CardGuid}_PersonList.xml");
            XmlFile.ExclusiveSave(persons, fileName);
        }

        private static void SaveToFile(Card card)
        {
            var fileName = Path.Combine(CardFolder, $"{card.CardGuid}.xml");
            XmlFile.ExclusiveSave(card.Data, fileName);
        }

        public IEnumerable<Card> FindChangedCards()
        {
            // Reads every queued card in Send in one pass, and merges each card with its
            // person-list file from the card folder, which is where Save writes it.
            var fileList = Directory.GetFiles(Path.Combine(CardFolder, "Send"), "*.xml").Select((string f) => f);
            var list = new List<Card>();
            foreach (var t in fileList)
            {
                try
                {
                    var item = new Card(XmlFile.ExclusiveRead(t));
                    var fileName = Path.Combine(CardFolder, string.Format("{0}_PersonList.xml", item.CardGuid));
                    if (File.Exists(fileName))
                    {
                        item.MergePersonList(XmlFile.ExclusiveRead(fileName));
                    }

                    list.Add(item);
                    // The queue file is deleted only after the card has been read and added to the
                    // list. A file that throws while being read is logged and left in Send.
                    FileHelper.TryDeleteOnce(t);
                }
                catch (Exception ex)
                {
                    LogManager.GetLogger("FileCardRepository").Error(ex);
                }
            }

            return list;
        }

        public void SaveCardList(CardList cardList)
        {
            // The SQLite card list and card-person entries are replaced before CardList.xml is
            // written.
            _sqliteCardRepo.SaveCardList(cardList);
            _sqliteCardPersonRepo.ReplaceCardPersonListEntries(cardList);

            var fileName = Path.Combine(CardFolder, "CardList.xml");
            cardList.Save(fileName);
        }

        public void MergeCardList(CardList cardList)
        {
            var entries = cardList.Data.FindMany("Card")
                .Select(xml => new CardListEntry(xml)).ToList();

            // A list with no Card elements leaves both SQLite and CardList.xml untouched.
            if (!entries.Any())
            {
                _log.Debug("There are no new cards to merge into the card list");
                return;
            }

            _log.Debug($"There are {entries.Count()} new cards to merge into the card list");
            SaveCardListEntries(entries);
        }

        public void SaveCardListEntry(CardListEntry cardListEntry)
        {
            SaveCardListEntries(new List<CardListEntry> { cardListEntry });
        }

        public void SaveCardListEntries(List<CardListEntry> cardListEntries)
        {
            var fileName = Path.Combine(CardFolder, "CardList.xml");

            // Entries are only merged into an existing list. While CardList.xml does not exist,
            // the update is logged and dropped, and the SQLite writes below are skipped as well.
            if (!File.Exists(fileName))
            {
                _log.Debug($"cardlist.xml has not been created. Ignoring update card list entry for card(s) {string.Join(",", cardListEntries.Select(entry => entry.CardGuid))}");
                return;
            }

            _sqliteCardRepo.SaveCardListEntries(cardListEntries);
            _sqliteCardPersonRepo.ReplaceCardPersonListEntries(cardListEntries);

            var xml = XmlFile.ExclusiveRead(fileName);
            var cardList = new CardList(xml);

            // Entries are applied one by one to the in-memory list, and Flush then writes the file
            // once.
            foreach (var cardListEntry in cardListEntries)
            {
                cardList.AddOrReplace(cardListEntry);
            }

            cardList.Flush(fileName);
        }

        public void SaveCardListEntryAndFireChangeNotification(CardListEntry entry)
        {
            SaveCardListEntry(entry); // persist entry in cardlist.xml

            // The list-update file is written even when SaveCardListEntry dropped the update
            // because CardList.xml did not exist yet. The DateTime.Now.Ticks prefix gives
            // successive updates of one card separate file names as long as the tick values
            // differ.
            var folder = ContextManager.CurrentContext.Storage.ListUpdateFolder;
            var filePath = Path.Combine(folder, $"{DateTime.Now.Ticks}_{entry.CardGuid}_C.xml");
            var saved = XmlFile.ExclusiveSave(entry.Data, filePath);
            // The communicator is told about the file only when ExclusiveSave returns true.
            if (saved)
                _nordeDorCommunicator.Enqueue(new FileUpdateMessage
                {
                    Action = LeapMessages.Action.FileChange,
                    FilePaths = new List<string> { filePath }
                });
        }

        /// <summary>
        /// Read from the current context on every access, so paths follow whichever context is
        /// current at call time.
        /// </summary>
        private static string CardFolder =>
            ContextManager.CurrentContext.Storage.CardFolder;

        private static string SendFolder =>
            Path.Combine(CardFolder, "Send");

        public IRepository New()
        {
            return new FileCardRepository();
        }

        public Card Find(System.Guid cardGuid)
        {
            var fileName = Path.Combine(CardFolder, $"{cardGuid}.xml");
            // Returns null when the card has no file. The person list is not merged here.
            return File.Exists(fileName) ? new Card(XmlFile.ExclusiveRead(fileName)) : null;
        }

        public CardPersonList FindCardPersonList(System.Guid cardGuid)
        {
            var fileName = Path.Combine(CardFolder, $"{cardGuid}_PersonList.xml");
            return File.Exists(fileName) ? new CardPersonList(cardGuid, XmlFile.ExclusiveRead(fileName)) : null;
        }

        public Card GetFromChangeQueue()
        {
            string fileName = null;
            try
            {
                var info = new DirectoryInfo(Path.Combine(CardFolder, "Send"));
                // The oldest file by creation time is taken first, which gives first-in, first-out
                // order.
                var file = info.GetFiles("*.xml").OrderBy(f => f.CreationTime).FirstOrDefault();
                if (file == null) return null;

                fileName = file.FullName;
                var cardId = Path.GetFileNameWithoutExtension(file.FullName);

                // A queue file whose name is empty or "0" is moved to Poison, and the method calls
                // itself for the next file. The recursion ends when Send has no more top-level
                // *.xml files.
                if (string.IsNullOrWhiteSpace(cardId) || cardId == "0")
                {
                    SaveToPoison(file.FullName);
                    return GetFromChangeQueue();
                }

                // FileName records the queue path so RemoveFromChangeQueue can delete this exact
                // file once the card has been processed.
                var card = new Card(XmlFile.ExclusiveRead(file.FullName)) { FileName = file.FullName };

                var personFile = Path.Combine(CardFolder, $"{card.CardGuid}_PersonList.xml");
                if (File.Exists(personFile))
                {
                    card.MergePersonList(XmlFile.ExclusiveRead(personFile));
                }

                return card;
            }
            catch (XmlException ex)
            {
                // Malformed XML sends the file to Poison and the method returns null. Exception
                // types other than XmlException are not caught here.
                _log.Error(ex);
                 SaveToPoison(fileName);
            }

            return null;
        }

        public void RemoveFromChangeQueue(Card card)
        {
            // Only the file name is kept, and the path is rebuilt under the current Send folder.
            var filename = Path.GetFileName(card.FileName);
            if (filename == null)
            {
                _log.Error("cannot resolve file name for card " + card.CardGuid);
                return;
            }
            var path = Path.Combine(SendFolder, filename);

            var file = new FileInfo(path);
            // The read-only attribute is cleared first so it does not block the delete.
            if (file.IsReadOnly)
                file.IsReadOnly = false;

            FileHelper.TryDelete(path);
        }

        public void MoveToPoisonQueue(System.Guid cardGuid)
        {
            SaveToPoison(Path.Combine(SendFolder, $"{cardGuid}.xml"));
        }

        private static void SaveToPoison(string file)
        {
            // Poison is a subfolder of Send. GetFiles on Send lists only its top level, so
            // poisoned files are not picked up again.
            var poisonPath = Path.Combine(SendFolder, "Poison");
            if (!Directory.Exists(poisonPath))
                Directory.CreateDirectory(poisonPath);

            var fileName = Path.GetFileName(file);
            if (fileName == null) return;
            var destFile = Path.Combine(poisonPath, fileName);
            // An earlier poisoned file with the same name is replaced by the newer one.
            if (File.Exists(destFile)) File.Delete(destFile);
            File.Move(file, destFile);
        }
    }
}
