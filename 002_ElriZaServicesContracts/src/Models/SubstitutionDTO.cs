/*
 * Substitution text for the client and three other-side roles, nested in MatterDTO under
 * __substitution.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class SubstitutionDTO
    {
        public string Client { get; set; }
        public string OtherSide { get; set; }
        public string OtherSideSolicitor { get; set; }
        public string OtherSideInsurer { get; set; }
    }
}
