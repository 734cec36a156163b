/*
 * Plain data holder pairing a current table id and file order with new ones and a new doc table
 * name.
 */
namespace ElriZa.Services
{
    public class ReplaceReferenceInfo
    {
        public string CurrentTableId { get; set; }
        public string CurrentFileOrder { get; set; }
        public string NewTableId { get; set; }
        public string NewFileOrder { get; set; }
        public string NewDocTableName { get; set; }
    }
}
