/*
 * Holds one parent card or definable-table record, keyed by table id and id, with the child cards
 * it relates to.
 */
using System.Collections.Generic;
using ElriZa.Services.Contracts;

namespace ElriZa.Services
{
    public class CardRelation : ICardRelation
    {
        public string ParentTableId { get; set; }

        public string ParentMatterCardId { get; set; }

        public List<IChildCardInfo> ChildMatterCards { get; set; }
    }
}
