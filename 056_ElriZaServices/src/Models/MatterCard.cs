/*
 * Plain data record pairing a card id with a table id, name and order, plus a client flag and
 * display sequence.
 */
namespace ElriZa.Services.Models
{
    public class MatterCard
    {
        public string CardId { get; set; } = null!;
        public string TableId { get; set; } = null!;
        public string TableName { get; set; } = null!;
        public bool IsClient { get; set; }
        public long TableOrder { get; set; }
        public string? DisplaySequence { get; set; }
    }
}
