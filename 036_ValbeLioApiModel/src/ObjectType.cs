/*
 * Object kinds; the PascalCase names alias earlier members, so Matter equals MATTER (1) and
 * MatterCard equals MATTER_CARD (5).
 */
namespace ValbeLio.Api.Model
{
    public enum ObjectType
    {
        FIRM,
        MATTER,
        DOCUMENT,
        CARD,
        DEFINABLETABLE,
        MATTER_CARD,
        Matter = MATTER,
        Document = DOCUMENT,
        DefinableTable = DEFINABLETABLE,
        MatterCard = MATTER_CARD
    }
}
