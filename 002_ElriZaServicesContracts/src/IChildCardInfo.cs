/*
 * Identifies a child card by table and matter card id, with a definable flag.
 */
namespace ElriZa.Services.Contracts
{
    public interface IChildCardInfo
    {
        string TableId { get; set; }

        string MatterCardId { get; set; }

        bool IsDefinable { get; set; }
    }
}
