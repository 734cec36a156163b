/*
 * Identifies a card by name, card id and display sequence, comparing them field by field and
 * hashing consistently with that comparison.
 */
using System;

namespace ElriZa.Services.Contracts.Models
{
    public class CardInfo : IEquatable<CardInfo>
    {
        public string? Name { get; set; }
        public string? CardId { get; set; }
        public string? DisplaySequence { get; set; }
        public bool Equals(CardInfo other)
        {
            // All three strings must match by ordinal value, and two nulls count as equal.
            if (this.Name == other.Name 
                && this.CardId == other.CardId && this.DisplaySequence == other.DisplaySequence)
                return true;
            return false;
        }

        public override int GetHashCode()
        {
            int hashName = Name == null ? 0 : Name.GetHashCode();
            int hashCardId = CardId == null ? 0 : CardId.GetHashCode();
            int hashDisplaySequence = DisplaySequence == null ? 0 : DisplaySequence.GetHashCode();
            // Combines the three hashes by XOR, with null counted as 0; swapped values such as
            // Name "a" with CardId "b" and Name "b" with CardId "a" give the same hash.
            return hashName ^ hashCardId ^ hashDisplaySequence;
        }
    }
}
