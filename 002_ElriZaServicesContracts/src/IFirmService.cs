/*
 * Exposes two read-only firm classification flags.
 */
namespace ElriZa.Services.Contracts
{
    public interface IFirmService
    {
        bool IsByLawyersFirm { get; }

        bool IsEnterpriseFirm { get; }
    }
}
