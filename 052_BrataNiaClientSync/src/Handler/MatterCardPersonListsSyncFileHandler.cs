/*
 * Imports the matter, card and person lists from one sync XML file. It streams the file, and each
 * recognised list element is cut out, renamed, stripped of its row-version attribute and saved
 * through its repository. The row versions collected this way are handed to the delta helper,
 * which runs only after all three lists have been saved. Any exception propagates to the base
 * Handle, which logs it and deletes the file.
 */
using log4net;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Contracts.DataContracts;
using System;
using System.Xml;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Handler
{
    internal class MatterCardPersonListsSyncFileHandler : SyncFileHandler
    {
        private readonly IMatterCardPersonListDeltaHelper _matterCardPersonListDeltaHelper;

        /// <summary>
        /// Passing nulls makes the main constructor fall back to the file-backed repositories and
        /// the default delta helper.
        /// </summary>
        public MatterCardPersonListsSyncFileHandler()
            : this(null, null, null, null)
        {
        }

        public MatterCardPersonListsSyncFileHandler(IMatterListRepository matterListRepository,
            ICardRepository cardRepository, IPersonRepository personRepository,
            IMatterCardPersonListDeltaHelper matterCardPersonListDeltaHelper)
            : base(SyncDataType.MatterCardPersonLists)
        {
            MatterListRepository = matterListRepository ?? new FileMatterListRepository();
            CardRepository = cardRepository ?? new FileCardRepository();
            PersonRepository = personRepository ?? new FilePersonRepository();
            _matterCardPersonListDeltaHelper = matterCardPersonListDeltaHelper ?? new MatterCardPersonListDeltaHelper();
        }

        private IMatterListRepository MatterListRepository { get; set; }

        private IPersonRepository PersonRepository { get; set; }

        private ICardRepository CardRepository { get; set; }

        /// <summary>
        /// A list missing from the file leaves its version field as UserDataListVersion initialised
        /// it, and ProcessDelta still runs with that value.
        /// </summary>
        protected override void HandleSyncFile(SyncFile file)
        {
            var listVersions = new UserDataListVersion();
            using (var reader = new XmlTextReader(file.SyncFileName))
            {
                while (reader.Read())
                {
                    // ReadOuterXml leaves the reader on the node after the consumed list. This is
                    // why the next checks run in the same iteration before the loop's Read, so a
                    // list that directly follows another is still seen.
                    if (reader.Name == "MatterList" && reader.NodeType == XmlNodeType.Element)
                        listVersions.MatterRowVersion = HandleMatterList(reader);

                    if (reader.Name == "CardList" && reader.NodeType == XmlNodeType.Element)
                        listVersions.CardRowVersion = HandleCardList(reader);

                    if (reader.Name != "PersonList" || reader.NodeType != XmlNodeType.Element) continue;
                    listVersions.PersonRowVersion = HandlePersonList(reader);
                }
            }
            _matterCardPersonListDeltaHelper.ProcessDelta(listVersions);
            LogManager.GetLogger("MatterCardPersonListsSyncFileHandler").Debug(@"matter, card, person lists OK");
        }

        /// <summary>
        /// Example: a MatterList element with LastRowVersionFromBuild="42" is saved as a Matters
        /// element without that attribute, and 42 is returned.
        /// </summary>
        private long HandleMatterList(XmlReader xmlReader)
        {
            var node = XElement.Parse(xmlReader.ReadOuterXml());
            node.Name = "Matters";

            var rowAttribute = node.Attribute("LastRowVersionFromBuild");
            // A missing attribute gives a null here and throws, and a non-numeric value makes
            // long.Parse throw. Either way the list is not saved.
            var lastRow = long.Parse(rowAttribute.Value);
            // The attribute is removed before saving so the stored list carries only its content,
            // not the build row version.
            rowAttribute.Remove();

            MatterListRepository.SaveMatterList(new AllMatterList(node));

            return lastRow;
        }

        /// <summary>
        /// Same steps as HandleMatterList: rename the element to Cards, take and drop
        /// LastRowVersionFromBuild, then save.
        /// </summary>
        private long HandleCardList(XmlReader xmlReader)
        {
            var node = XElement.Parse(xmlReader.ReadOuterXml());
            node.Name = "Cards";

            var rowAttribute = node.Attribute("LastRowVersionFromBuild");

            var lastRow = long.Parse(rowAttribute.Value);
            rowAttribute.Remove();

            CardRepository.SaveCardList(new CardList(node));

            return lastRow;
        }

        /// <summary>
        /// Same steps again for persons: rename to Persons, take and drop the row version, then
        /// save.
        /// </summary>
        private long HandlePersonList(XmlReader xmlReader)
        {
            var node = XElement.Parse(xmlReader.ReadOuterXml());
            node.Name = "Persons";

            var rowAttribute = node.Attribute("LastRowVersionFromBuild");

            var lastRow = long.Parse(rowAttribute.Value);
            rowAttribute.Remove();

            PersonRepository.SavePersonList(new PersonList(node));

            return lastRow;
        }
    }
}
