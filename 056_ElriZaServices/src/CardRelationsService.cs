/*
 * Builds parent-to-child relations between matter cards and definable-table records, either from
 * two XML elements (Parse) or from a MatterContextDTO (ParseViaMatterContext). Both routes scan
 * cards first and definable tables second. Each entry that lists related ids becomes one
 * CardRelation, unless a relation with the same parent table id and id is already in the list.
 * Each related id is resolved to a ChildCardInfo: card passes search the cards before the
 * definables, and definable passes search in the reverse order. Children that share a table get a
 * 1-based Order in arrival order. The substitution table ids decide which card wins when one card
 * id appears under several tables.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Services
{
    public class CardRelationsService
    {
        /// <summary>
        /// Table ids that form one group for child lookups. The constants below are compile-time
        /// values, so declaring them after this field is fine. A parent inside the group prefers a
        /// child card whose table is also in the group, and a parent outside the group prefers a
        /// child card outside it.
        /// </summary>
        private readonly string[] SubstitutionTables = new string[] { CLIENT_ID, OTHER_SIDE_ID, OTHER_SIDE_SOLICITOR_ID, OTHER_SIDE_INSURER_ID };
        private const string CLIENT_ID = "3";
        private const string OTHER_SIDE_ID = "7";
        private const string OTHER_SIDE_SOLICITOR_ID = "4";
        private const string OTHER_SIDE_INSURER_ID = "193";

        /// <summary>
        /// Cards are processed before definable tables. A card relation therefore claims a (table
        /// id, id) pair first, and a definable entry with the same pair is skipped.
        /// </summary>
        public List<CardRelation> Parse(XElement cardsXml, XElement definableTablesXml)
        {
            var cardRelations = new List<CardRelation>();
            GetCardRelationsFromCardsXml(cardRelations, cardsXml, definableTablesXml);
            GetCardRelationsFromDefinableTablesXml(cardRelations, cardsXml, definableTablesXml);
            return cardRelations;
        }

        public List<ICardRelation> ParseViaMatterContext(MatterContextDTO matterContext)
        {
            var cardRelations = new List<ICardRelation>();
            // A null context gives an empty list.
            if (matterContext != null)
            {
                GetCardRelationsFromCards(cardRelations, matterContext.MatterCards, matterContext.DefinableTables);
                GetCardRelationsFromDefinableTables(cardRelations, matterContext.MatterCards, matterContext.DefinableTables);
            }
            return cardRelations;
        }

        /// <summary>
        /// Builds one relation per card that lists related tables and has a non-empty MatterCardId.
        /// Related ids that resolve to nothing are left out of the children.
        /// </summary>
        private void GetCardRelationsFromCards(List<ICardRelation> cardRelations, MatterCardDTO[] cards, MatterDefinableTableDTO[] definableTables)
        {
            foreach (var card in cards)
            {
                var relatedTables = card.RelatedTables;
                if (relatedTables != null && relatedTables.Count > 0)
                {
                    var parentMatterCardId = card.MatterCardId;
                    if (!String.IsNullOrEmpty(parentMatterCardId))
                    {
                        var parentTableId = card.TableId;
                        // The same card id can appear once per table, so the check uses both ids.
                        // A repeat of the same pair is skipped, and only its first occurrence
                        // contributes children.
                        if (!cardRelations.Any(a => a.ParentTableId == parentTableId && a.ParentMatterCardId == parentMatterCardId))
                        {
                            var childCards = new List<IChildCardInfo>();
                            foreach (var relatedTable in relatedTables)
                            {
                                // The parent's table id is passed so that, when several cards
                                // share the related id, the lookup can prefer one from the
                                // matching substitution group.
                                var childCard = FindChildCardInCards(cards, parentTableId, relatedTable);
                                if (childCard == null)
                                {
                                    childCard = FindChildCardInDefinables(definableTables, relatedTable);
                                }

                                if (childCard != null)
                                {
                                    // Counts the siblings already added from the same table. For
                                    // children from tables A, B, A, the orders become 1, 1, 2.
                                    var order = childCards.Where(a => a.TableId == childCard.TableId).Count();
                                    childCard.Order = order + 1;
                                    childCards.Add(childCard);
                                }
                            }
                            var cardRelation = new CardRelation
                            {
                                ParentTableId = parentTableId,
                                ParentMatterCardId = parentMatterCardId,
                                ChildMatterCards = childCards
                            };
                            cardRelations.Add(cardRelation);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Mirrors GetCardRelationsFromCards for definable-table records, which are keyed by
        /// RecordId. Unlike cards, an empty RecordId is not skipped.
        /// </summary>
        private void GetCardRelationsFromDefinableTables(List<ICardRelation> cardRelations, MatterCardDTO[] cards, MatterDefinableTableDTO[] definableTables)
        {
            foreach (var tag in definableTables)
            {
                var relatedTables = tag.RelatedTables;
                if (relatedTables != null && relatedTables.Count > 0)
                {
                    var parentRecordId = tag.RecordId;
                    var parentTableId = tag.TableId;
                    if (!cardRelations.Any(a => a.ParentTableId == parentTableId && a.ParentMatterCardId == parentRecordId))
                    {
                        var childTags = new List<IChildCardInfo>();
                        foreach (var relatedTable in relatedTables)
                        {
                            // Definable records are tried first here, and cards only when no
                            // record has this id.
                            var childTag = FindChildCardInDefinables(definableTables, relatedTable);
                            if (childTag == null)
                            {
                                // The parent's definable table id is passed as parentTableId, so
                                // the substitution-group preference applies only if that id
                                // matches one of the group's values.
                                childTag = FindChildCardInCards(cards, parentTableId, relatedTable);
                            }

                            if (childTag != null)
                            {
                                var order = childTags.Where(a => a.TableId == childTag.TableId).Count();
                                childTag.Order = order + 1;
                                childTags.Add(childTag);
                            }
                        }
                        var cardRelation = new CardRelation
                        {
                            ParentTableId = parentTableId,
                            ParentMatterCardId = parentRecordId,
                            ChildMatterCards = childTags
                        };
                        cardRelations.Add(cardRelation);
                    }
                }
            }
        }

        /// <summary>
        /// XML form of the card pass. Each direct child of cardsXml is one card, and the text of
        /// each RelatedTables/RelatedTable element is a related id.
        /// </summary>
        private void GetCardRelationsFromCardsXml(List<CardRelation> cardRelations, XElement cardsXml, XElement definableTablesXml)
        {
            foreach (XElement childElement in cardsXml.Elements())
            {
                XElement relatedTablesEl = childElement.Element("RelatedTables");
                if (relatedTablesEl != null)
                {
                    // An empty RelatedTables element gives Count 0, so no relation is created for
                    // that card.
                    var relatedTables = relatedTablesEl.Elements("RelatedTable").Select(a => a.Value).ToList();
                    if (relatedTables.Count > 0)
                    {
                        // A missing MatterCardId element becomes null through the ?. operator and
                        // is skipped by the empty check below.
                        var parentMatterCardId = childElement.Element("MatterCardId")?.Value;
                        if (!String.IsNullOrEmpty(parentMatterCardId))
                        {
                            var parentTableId = childElement.Element("Table_TableId").Value;
                            if (!cardRelations.Any(a => a.ParentTableId == parentTableId && a.ParentMatterCardId == parentMatterCardId))
                            {
                                var childCards = new List<IChildCardInfo>();
                                foreach (var relatedTable in relatedTables)
                                {
                                    var childCard = FindChildCardInCardsXml(cardsXml, parentTableId, relatedTable);
                                    if (childCard == null)
                                    {
                                        childCard = FindChildCardInDefinablesXml(definableTablesXml, relatedTable);
                                    }

                                    if (childCard != null)
                                    {
                                        // Each ChildCardInfo is a new object from the Find method,
                                        // so setting Order here affects only this relation's
                                        // child.
                                        var order = childCards.Where(a => a.TableId == childCard.TableId).Count();
                                        childCard.Order = order + 1;
                                        childCards.Add(childCard);
                                    }
                                }
                                var cardRelation = new CardRelation
                                {
                                    ParentTableId = parentTableId,
                                    ParentMatterCardId = parentMatterCardId,
                                    ChildMatterCards = childCards
                                };
                                cardRelations.Add(cardRelation);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// XML form of the definable pass. Each child of definableTablesXml is one record, keyed by
        /// its RecordId and DefinableTableId elements.
        /// </summary>
        private void GetCardRelationsFromDefinableTablesXml(List<CardRelation> cardRelations, XElement cardsXml, XElement definableTablesXml)
        {
            foreach (XElement childElement in definableTablesXml.Elements())
            {
                XElement relatedTablesEl = childElement.Element("RelatedTables");
                if (relatedTablesEl != null)
                {
                    var relatedTables = relatedTablesEl.Elements("RelatedTable").Select(a => a.Value).ToList();
                    if (relatedTables.Count > 0)
                    {
                        var parentRecordId = childElement.Element("RecordId").Value;
                        var parentTableId = childElement.Element("DefinableTableId").Value;
                        if (!cardRelations.Any(a => a.ParentTableId == parentTableId && a.ParentMatterCardId == parentRecordId))
                        {
                            var childTags = new List<IChildCardInfo>();
                            foreach (var relatedTable in relatedTables)
                            {
                                var childTag = FindChildCardInDefinablesXml(definableTablesXml, relatedTable);
                                if (childTag == null)
                                {
                                    childTag = FindChildCardInCardsXml(cardsXml, parentTableId, relatedTable);
                                }

                                if (childTag != null)
                                {
                                    var order = childTags.Where(a => a.TableId == childTag.TableId).Count();
                                    childTag.Order = order + 1;
                                    childTags.Add(childTag);
                                }
                            }
                            var cardRelation = new CardRelation
                            {
                                ParentTableId = parentTableId,
                                ParentMatterCardId = parentRecordId,
                                ChildMatterCards = childTags
                            };
                            cardRelations.Add(cardRelation);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Collects every card whose MatterCardId equals the requested id and picks one by
        /// substitution group. It falls back to the first candidate, and returns null only when no
        /// card has that id. For example, with candidates in tables "12" and "7", a parent in table
        /// "3" gets the "7" card, and a parent in table "12" gets the "12" card.
        /// </summary>
        public ChildCardInfo FindChildCardInCardsXml(XElement cardsXml, string parentTableId, string matterCardId)
        {
            // ToList runs the element scan once, because the candidates are searched up to twice
            // below.
            var possibleChildCards = cardsXml.Elements().Where(a => a.Element("MatterCardId")?.Value == matterCardId).ToList();
            XElement childCard = null;
            if (IsSubstitutionTable(parentTableId))
            {
                childCard = possibleChildCards.FirstOrDefault(a => SubstitutionTables.Contains(a.Element("Table_TableId").Value));
            }
            else
            {
                childCard = possibleChildCards.FirstOrDefault(a => !SubstitutionTables.Contains(a.Element("Table_TableId").Value));
            }

            if (childCard == null)
            {
                // When no candidate matches the preferred group, the first card with that id is
                // used, whichever table it belongs to.
                childCard = possibleChildCards.FirstOrDefault();
                if (childCard == null)
                {
                    return null;
                }
            }

            // The returned TableId is the chosen card's table, not the parent's table, and
            // IsDefinable is false.
            return new ChildCardInfo
            {
                MatterCardId = matterCardId,
                TableId = childCard.Element("Table_TableId").Value,
                IsDefinable = false
            };
        }

        /// <summary>
        /// Returns the first record whose RecordId matches, or null when the XML is null or no
        /// record matches. IsDefinable is set to true.
        /// </summary>
        public ChildCardInfo FindChildCardInDefinablesXml(XElement definableTablesXml, string recordId)
        {
            if (definableTablesXml == null)
            {
                return null;
            }
            var definableTable = definableTablesXml.Elements().FirstOrDefault(a => a.Element("RecordId").Value == recordId);
            if (definableTable == null)
            {
                return null;
            }

            return new ChildCardInfo
            {
                MatterCardId = recordId,
                TableId = definableTable.Element("DefinableTableId").Value,
                IsDefinable = true
            };
        }

        /// <summary>
        /// Same selection as FindChildCardInCardsXml over DTOs. possibleChildCards is a deferred
        /// query, so each FirstOrDefault re-filters the array.
        /// </summary>
        private ChildCardInfo FindChildCardInCards(MatterCardDTO[] cards, string parentTableId, string matterCardId)
        {
            var possibleChildCards = cards.Where(a => a.MatterCardId == matterCardId);
            MatterCardDTO childCard = null;
            if (IsSubstitutionTable(parentTableId))
            {
                childCard = possibleChildCards.FirstOrDefault(a => SubstitutionTables.Contains(a.TableId));
            }
            else
            {
                childCard = possibleChildCards.FirstOrDefault(a => !SubstitutionTables.Contains(a.TableId));
            }

            if (childCard == null)
            {
                childCard = possibleChildCards.FirstOrDefault();
                if (childCard == null)
                {
                    return null;
                }
            }

            return new ChildCardInfo
            {
                MatterCardId = matterCardId,
                TableId = childCard.TableId,
                IsDefinable = false
            };
        }

        /// <summary>
        /// Returns the first definable record with the requested RecordId as a child marked
        /// IsDefinable, or null when the array is null or nothing matches.
        /// </summary>
        public ChildCardInfo FindChildCardInDefinables(MatterDefinableTableDTO[] definableTables, string recordId)
        {
            if (definableTables == null)
            {
                return null;
            }

            var definableTable = definableTables.FirstOrDefault(a => a.RecordId == recordId);
            if (definableTable == null)
            {
                return null;
            }

            return new ChildCardInfo
            {
                MatterCardId = recordId,
                TableId = definableTable.TableId,
                IsDefinable = true
            };
        }

        /// <summary>
        /// Compares by string equality, so "3" is in the group and "03" is not.
        /// </summary>
        private bool IsSubstitutionTable(string tableId)
        {
            return SubstitutionTables.Contains(tableId);
        }
    }
}
