/*
 * Links a parent table and matter card to a list of child card entries.
 */
using System.Collections.Generic;

namespace ElriZa.Services.Contracts
{
    public interface ICardRelation
    {
        string ParentTableId { get; set; }

        string ParentMatterCardId { get; set; }

        List<IChildCardInfo> ChildMatterCards { get; set; }
    }
}
