/*
 * Wraps one Matter element of a matter list, keyed by its guid attribute, with properties read
 * from the XML on each access. Nested wrapper classes turn the Cards and ACL children into keyed
 * entries that also carry the owning matter's id, so entries from different matters never share a
 * key. Card entries also receive a Substitution built from the matter's Substitution fields.
 * FromMatter assembles a new Matter element from a matter document and its cards, copying some
 * elements whole and moving others to flatter names. SetType is the only member here that writes
 * to the element.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using NorreLix.Shared;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterListEntry : KeyedLeapData<string>
    {
        /// <summary>
        /// The matter id and substitution given at construction are passed to every card entry this
        /// wrapper builds.
        /// </summary>
        public class CardList : UserData
        {
            public CardList(string matterId, Substitution substitution, XElement cardListXml) : base(cardListXml)
            {
                MatterId = matterId;
                Substitution = substitution;
            }

            public string MatterId { get; }

            public Substitution Substitution { get; }

            /// <summary>
            /// New entries are built from the Card children on every get, and an empty Cards
            /// element yields an empty list.
            /// </summary>
            public List<CardListEntry> CardListEntries
            {
                get
                {
                    return XmlHelper
                        .FindMany(Data, "Card")
                        .Select((record) => new CardListEntry(MatterId, Substitution, record))
                        .ToList();
                }
            }
        }

        /// <summary>
        /// Value key over matter, card and table ids. Two keys are equal only when all three
        /// strings match ordinally, and two null ids count as equal.
        /// </summary>
        public class CardListEntryKey
        {
            public string MatterId { get; }
            public string CardId { get; }
            public string TableId { get; }

            public CardListEntryKey(string matterId, string cardId, string tableId)
            {
                MatterId = matterId;
                CardId = cardId;
                TableId = tableId;
            }

            public override bool Equals(object obj)
            {
                // An exact GetType check is used instead of is, so an object of a derived key type
                // never equals a base key.
                if (obj == null || GetType() != obj.GetType())
                {
                    return false;
                }

                var key = (CardListEntryKey) obj;

                return MatterId == key.MatterId
                    && CardId == key.CardId
                    && TableId == key.TableId;
            }

            public override int GetHashCode()
            {
                // Tuple hashing copes with null items, which keeps the hash consistent with Equals
                // when CardId or TableId is missing.
                return Tuple.Create(MatterId, CardId, TableId).GetHashCode();
            }
        }

        /// <summary>
        /// CardId and TableId come back null when their elements are missing, and the key built
        /// from them still works.
        /// </summary>
        public class CardListEntry : KeyedLeapData<CardListEntryKey>
        {
            public string MatterId { get; }

            public Substitution Substitution { get; }

            public string CardId { get { return XmlHelper.GetOptional<string>(Data, "RecordId"); } }

            public string TableId
            {
                get { return XmlHelper.GetOptional<string>(Data, "TableId"); }
            }

            public string SubstitutionTableId
            {
                // Maps this card's table id through the matter's Substitution. The rule for that
                // mapping lives in Substitution, not here.
                get { return Substitution.GetSubstitutionTableId(TableId); }
            }

            public string MatterCardId
            {
                get { return XmlHelper.GetOptional<string>(Data, "MatterCardId"); }
            }

            public string Description
            {
                // Read from the nested Table/Description path, not from a direct child.
                get { return XmlHelper.GetOptional<string>(Data, "Table/Description"); }
            }

            public string DisplaySequence
            {
                get { return XmlHelper.GetOptional<string>(Data, "DisplaySequence"); }
            }

            public string Order
            {
                get { return XmlHelper.GetOptional<string>(Data, "Order"); }
            }

            public CardListEntry(string matterId, Substitution substitution, XElement entryXml) : base(entryXml)
            {
                MatterId = matterId;
                Substitution = substitution;
            }

            public override CardListEntryKey GetKey()
            {
                return new CardListEntryKey(MatterId, CardId, TableId);
            }
        }

        public class AccessControlList : UserData
        {
            public AccessControlList(string matterId, XElement accessControlListXml) : base(accessControlListXml)
            {
                MatterId = matterId;
            }

            public string MatterId { get; }

            public List<AccessControlListEntry> AccessControlListEntries
            {
                get
                {
                    // Each Id child of the ACL element becomes one entry tagged with the matter
                    // id.
                    return XmlHelper
                        .FindMany(Data, "Id")
                        .Select((record) => new AccessControlListEntry(MatterId, record))
                        .ToList();
                }
            }
        }

        /// <summary>
        /// Follows the same equality pattern as CardListEntryKey, over matter id and staff id.
        /// </summary>
        public class AccessControlListEntryKey
        {
            public string MatterId { get; }
            public string AllowedAdditionalStaffId { get; }

            public AccessControlListEntryKey(string matterId, string allowedAdditionalStaffId)
            {
                MatterId = matterId;
                AllowedAdditionalStaffId = allowedAdditionalStaffId;
            }

            public override bool Equals(object obj)
            {
                if (obj == null || GetType() != obj.GetType())
                {
                    return false;
                }

                var key = (AccessControlListEntryKey) obj;

                return MatterId == key.MatterId
                       && AllowedAdditionalStaffId == key.AllowedAdditionalStaffId;
            }

            public override int GetHashCode()
            {
                return Tuple.Create(MatterId, AllowedAdditionalStaffId).GetHashCode();
            }
        }

        public class AccessControlListEntry : KeyedLeapData<AccessControlListEntryKey>
        {
            public string MatterId { get; }
            /// <summary>
            /// Value is the concatenated text of the whole Id element, so any child elements inside
            /// it would have their text joined into the id.
            /// </summary>
            public string AllowedAdditionalStaffId { get { return Data.Value; } }

            public AccessControlListEntry(string matterId, XElement entryXml) : base(entryXml)
            {
                MatterId = matterId;
            }

            public override AccessControlListEntryKey GetKey()
            {
                return new AccessControlListEntryKey(MatterId, AllowedAdditionalStaffId);
            }
        }

        public MatterListEntry(XElement entryXml) : base(entryXml)
        {
        }

        /// <summary>
        /// The entry key, list lookups and AddOrReplace all depend on this guid attribute.
        /// </summary>
        public Guid MatterGuid { get { return XmlHelper.GetAttr<Guid>(Data, "guid"); } }

        /// <summary>
        /// Setting Value replaces all content of the existing Type element. If there is none, a new
        /// Type element is appended. Returning this lets calls chain after FromMatter.
        /// </summary>
        public MatterListEntry SetType(String type)
        {
            var typeElement = XmlHelper.Find(Data, "Type");
            if (typeElement != null)
            {
                typeElement.Value = type;
            }
            else
            {
                Data.Add(new XElement("Type", type));
            }
            return this;
        }

        public string MatterGuidAsString
        {
            get { return MatterGuid.ToString(); }
        }

        /// <summary>
        /// Uses the guid's default hyphenated string, the same form that the list's guid queries
        /// format.
        /// </summary>
        public override String GetKey()
        {
            return MatterGuidAsString;
        }

        public String MatterType { get { return XmlHelper.GetOptional<string>(Data, "Type"); } }

        public String State { get { return XmlHelper.GetOptional<string>(Data, "State"); } }

        public int DeleteCode { get { return XmlHelper.GetOptional<int>(Data, "DeleteCode"); } }

        public String LastUpdate { get { return XmlHelper.GetOptional<string>(Data, "LastUpdate"); } }

        public String OtherRefs { get { return XmlHelper.GetOptional<string>(Data, "OtherRefs"); } }

        public String FileNumber { get { return XmlHelper.GetOptional<string>(Data, "FileNumber"); } }

        public String MatterStatus { get { return XmlHelper.GetOptional<string>(Data, "Status"); } }

        public String Staff { get { return XmlHelper.GetOptional<string>(Data, "Staff"); } }

        public String Responsible { get { return XmlHelper.GetOptional<string>(Data, "Responsible"); } }

        /// <summary>
        /// The access levels sit in an Access attribute on the Responsible, Acting, Assisting and
        /// Credit elements. FromMatter copies those elements from the Staff child.
        /// </summary>
        public Int32 ResponsibleAccess { get { return XmlHelper.GetAttrOptional<Int32>(Data, "Responsible", "Access"); } }

        public String Acting { get { return XmlHelper.GetOptional<string>(Data, "Acting"); } }

        public Int32 ActingAccess { get { return XmlHelper.GetAttrOptional<Int32>(Data, "Acting", "Access"); } }

        public String Assisting { get { return XmlHelper.GetOptional<string>(Data, "Assisting"); } }

        public Int32 AssistingAccess { get { return XmlHelper.GetAttrOptional<Int32>(Data, "Assisting", "Access"); } }

        public String Credit { get { return XmlHelper.GetOptional<string>(Data, "Credit"); } }

        public Int32 CreditAccess { get { return XmlHelper.GetAttrOptional<Int32>(Data, "Credit", "Access"); } }

        public String InstructionDate { get { return XmlHelper.GetOptional<string>(Data, "InstructionDate"); } }

        public String DescriptionFirst { get { return XmlHelper.GetOptional<string>(Data, "Description/First"); } }
        
        public String DescriptionSecond { get { return XmlHelper.GetOptional<string>(Data, "Description/Second"); } }

        public String DescriptionFirstLong { get { return XmlHelper.GetOptional<string>(Data, "Description/FirstLong"); } }
        
        public String CustomDescription { get { return XmlHelper.GetOptional<string>(Data, "CustomDescription"); } }

        public String SubstitutionClient { get { return XmlHelper.GetOptional<string>(Data, "Substitution/Client"); } }

        public String SubstitutionOtherSide { get { return XmlHelper.GetOptional<string>(Data, "Substitution/OtherSide"); } }

        public String SubstitutionOtherSideSolicitor { get { return XmlHelper.GetOptional<string>(Data, "Substitution/OtherSideSolicitor"); } }

        public String SubstitutionOtherSideInsurer { get { return XmlHelper.GetOptional<string>(Data, "Substitution/OtherSideInsurer"); } }

        /// <summary>
        /// Reads the Enabled attribute of the ACL element that FromMatter copies whole from the
        /// matter.
        /// </summary>
        public Boolean AclEnabled { get { return XmlHelper.GetAttrOptional<Boolean>(Data, "ACL", "Enabled"); } }

        public Boolean IsCurrent { get { return XmlHelper.GetOptional<Boolean>(Data, "IsCurrent"); } }
        
        public Boolean TaxFree { get { return XmlHelper.GetOptional<Boolean>(Data, "TaxFree"); } }
        
        public String BillingCategoryId { get { return XmlHelper.GetOptional<string>(Data, "BillingCategoryId"); } }
        
        /// <summary>
        /// These are attributes of the LegalAid element that FromMatter copies after removing its
        /// MatterJSON child.
        /// </summary>
        public Int32 LegalAidBillingMode { get { return XmlHelper.GetAttrOptional<Int32>(Data, "LegalAid", "billingMode"); } }
        
        public Int32 LegalAidBillingStage { get { return XmlHelper.GetAttrOptional<Int32>(Data, "LegalAid", "billingStage"); } }
        
        public Boolean LegalAidIsLegalAidMatter { get { return XmlHelper.GetAttrOptional<Boolean>(Data, "LegalAid", "isLegalAidMatter"); } }
        
        public String InstanceGuid { get { return XmlHelper.GetOptional<string>(Data, "InstanceGuid"); } }

        /// <summary>
        /// Unlike most properties here, Version uses the required attribute getter.
        /// </summary>
        public Int32 Version { get { return XmlHelper.GetAttr<Int32>(Data, "ver"); } }

        public String DefaultTaxCode_IncomeGST { get { return XmlHelper.GetOptional<string>(Data, "Financial/TaxCodes/IncomeGST"); } }

        public String DefaultTaxCode_ExpenseGST { get { return XmlHelper.GetOptional<string>(Data, "Financial/TaxCodes/ExpenseGST"); } }

        public String DefaultTaxCode_GST { get { return XmlHelper.GetOptional<string>(Data, "Financial/TaxCodes/GST"); } }

        public String AIMatterStatus { get { return XmlHelper.GetOptional<string>(Data, "AIMatterStatus"); } }

        /// <summary>
        /// A new Substitution and CardList are built on each get from the Substitution child
        /// values. A missing Cards element gives an empty list through a temporary element that is
        /// never attached to Data.
        /// </summary>
        public List<CardListEntry> CardListEntries
        {
            get
            {
                return new CardList(
                        MatterGuidAsString,
                        new Substitution
                        {
                            SubstitutionClientTableId = SubstitutionClient,
                            SubstitutionOtherSideTableId = SubstitutionOtherSide,
                            SubstitutionOtherSideSolicitorTableId = SubstitutionOtherSideSolicitor,
                            SubstitutionOtherSideInsurerTableId = SubstitutionOtherSideInsurer
                        },
                        Data.Element("Cards") ?? new XElement("Cards"))
                    .CardListEntries;
            }
        }

        /// <summary>
        /// Same pattern as CardListEntries: a missing ACL element gives an empty list, and the
        /// temporary element is not attached.
        /// </summary>
        public List<AccessControlListEntry> AccessControlListEntries
        {
            get
            {
                return new AccessControlList(
                        MatterGuidAsString,
                        Data.Element("ACL") ?? new XElement("ACL"))
                    .AccessControlListEntries;
            }
        }

        /// <summary>
        /// Reads IsArchived directly under Matter. FromMatter lifts that element out of
        /// Archive/IsArchived in the source.
        /// </summary>
        public bool GetIsArchived()
        {
            return XmlHelper.GetOptional<bool>(Data, "IsArchived");
        }

        public static MatterListEntry FromXml(XElement entry)
        {
            return new MatterListEntry(entry);
        }

        /// <summary>
        /// Builds a Matter element in a fixed child order: copied fields first, then optional
        /// Financial, then Cards, then optional LegalAid.
        /// </summary>
        public static MatterListEntry FromMatter(MatterWithCards matterCards)
        {
            var matterDoc = matterCards.Matter;
            // The guid and ver attributes come from Version. Found elements keep their own names,
            // so Version/LastUpdate arrives as LastUpdate and Staff/Responsible as Responsible.
            // Nulls from Find are skipped by the XElement constructor. A few values are renamed:
            // File/Number becomes FileNumber, Staff/Initials becomes Staff, and InstructionDate
            // takes the critical date whose field id matches the fixed value. Those renamed values
            // default to empty text.
            var matterEntry = new XElement("Matter"
                , new XAttribute("guid", XmlHelper.Get<Guid>(matterDoc.Data, "Version/RecordId"))
                , new XAttribute("ver", XmlHelper.Get<int>(matterDoc.Data, "Version/BaseVersion"))
                , XmlHelper.Find(matterDoc.Data, "Type")
                , XmlHelper.Find(matterDoc.Data, "State")
                , XmlHelper.Find(matterDoc.Data, "DeleteCode")
                , XmlHelper.Find(matterDoc.Data, "Version/LastUpdate")
                , new XElement("OtherRefs", XmlHelper.GetOptional<string>(matterDoc.Data, "File/OtherRefs") ?? string.Empty)
                , new XElement("FileNumber", XmlHelper.GetOptional<string>(matterDoc.Data, "File/Number") ?? string.Empty)
                , XmlHelper.Find(matterDoc.Data, "Status")
                , new XElement("Staff", XmlHelper.GetOptional<string>(matterDoc.Data, "Staff/Initials") ?? string.Empty)
                , XmlHelper.Find(matterDoc.Data, "Staff/Responsible")
                , XmlHelper.Find(matterDoc.Data, "Staff/Acting")
                , XmlHelper.Find(matterDoc.Data, "Staff/Assisting")
                , XmlHelper.Find(matterDoc.Data, "Staff/Credit")
                , new XElement("InstructionDate", XmlHelper.GetOptional<string>(matterDoc.Data, "CriticalDates/CriticalDate[Value_FieldId='9F21']/Value") ?? string.Empty)
                , XmlHelper.Find(matterDoc.Data, "Archive/IsArchived")
                , XmlHelper.Find(matterDoc.Data, "IsCurrent")
                , XmlHelper.Find(matterDoc.Data, "Description")
                , XmlHelper.Find(matterDoc.Data, "Substitution")
                , XmlHelper.Find(matterDoc.Data, "ACL")
                , XmlHelper.Find(matterDoc.Data, "TaxFree")
                , new XElement("CustomDescription", XmlHelper.GetOptional<string>(matterDoc.Data, "CustomDescription") ?? string.Empty)
                , XmlHelper.Find(matterDoc.Data, "AIMatterStatus")
            );

            // Tax codes are rebuilt rather than copied, so each code is read as an optional Guid,
            // and a missing code gives an empty element.
            if (XmlHelper.Find(matterDoc.Data, "Financial/TaxCodes") != null)
            {
                var financialElement = new XElement("Financial");
                var taxCodesElement = new XElement("TaxCodes"
                    , new XElement("IncomeGST", XmlHelper.GetOptional<Guid?>(matterDoc.Data, "Financial/TaxCodes/IncomeGST"))
                    , new XElement("ExpenseGST", XmlHelper.GetOptional<Guid?>(matterDoc.Data, "Financial/TaxCodes/ExpenseGST"))
                    , new XElement("GST", XmlHelper.GetOptional<Guid?>(matterDoc.Data, "Financial/TaxCodes/GST"))
                );
                financialElement.Add(taxCodesElement);
                matterEntry.Add(financialElement);
            }

            // The card collection is converted by ToCardsForMatterListEntry and appended after any
            // Financial element.
            matterEntry.Add(matterCards.Cards.ToCardsForMatterListEntry());

            var legalAid = XmlHelper.Find(matterDoc.Data, "LegalAid");
            if (legalAid != null)
            {
                // MatterJSON is removed from the element Find returned before it is added, so the
                // entry's LegalAid never carries it. Add clones that element if it still has a
                // parent.
                var legalAidJson = XmlHelper.Find(legalAid, "MatterJSON");
                legalAidJson?.Remove();

                matterEntry.Add(legalAid);
            }

            return new MatterListEntry(matterEntry);
        }
    }
}
