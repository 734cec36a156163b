/*
 * Region codes; Enum.Parse is case-sensitive by default, so "EU" does not match Eu.
 */
namespace ValbeLio.Api.Model
{
    public enum Region
    {
        AU,
        US,
        UK,
        CA,
        Eu,
        Na
    }
}
