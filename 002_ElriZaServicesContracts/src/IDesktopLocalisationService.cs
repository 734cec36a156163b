/*
 * Supplies the localised alias used for the state header.
 */
namespace ElriZa.Services.Contracts
{
    public interface IDesktopLocalisationService
    {
        string GetStateHeaderAlias();
    }
}
