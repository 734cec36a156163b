/*
 * Holds RenraRia credential and environment settings, plus fixed content table ids and a table
 * type name kept as shared constants.
 */
namespace ElriZa.Services.RenraRia
{
    public class RenraRiaConfig
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public string EnvCode { get; set; }
    }

    public static class ContentConstants
    {
        public static readonly string CardTableId = "2";
        public static readonly string CardBasedTableType = "CardBased";
        public static readonly string ClientTableId = "3";
    }
}
