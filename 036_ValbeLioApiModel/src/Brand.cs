/*
 * Lists the three brands a service can be configured for.
 */
namespace ValbeLio.Api.Model
{
    public enum Brand { LEAP, GARSARIA, Legalsuper };
}
