namespace NorreLix.Shared
{
    /// <summary>
    /// The substitution tables of a matter: the table ids that stand in for its client, other side,
    /// other side solicitor and other side insurer roles.
    /// </summary>
    public class Substitution
    {
        public string SubstitutionClientTableId { get; set; }
        public string SubstitutionOtherSideTableId { get; set; }
        public string SubstitutionOtherSideSolicitorTableId { get; set; }
        public string SubstitutionOtherSideInsurerTableId { get; set; }

        /// <summary>
        /// The role ("Client", "OtherSide", "OtherSideSolicitor", "OtherSideInsurer") whose
        /// substitution table is the given table, or null when the table substitutes no role.
        /// </summary>
        public string GetSubstitutionTableId(string tableId)
        {
            if (string.IsNullOrEmpty(tableId)) return null;
            if (tableId == SubstitutionClientTableId) return "Client";
            if (tableId == SubstitutionOtherSideTableId) return "OtherSide";
            if (tableId == SubstitutionOtherSideSolicitorTableId) return "OtherSideSolicitor";
            if (tableId == SubstitutionOtherSideInsurerTableId) return "OtherSideInsurer";
            return null;
        }
    }
}
