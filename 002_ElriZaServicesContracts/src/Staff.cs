/*
 * Staff member id and name with an auto-time flag.
 */
namespace ElriZa.Services.Contracts
{
    public class Staff
    {
        public string StaffId { get; set; }
        public string Name { get; set; }
        public bool IsAutoTime { get; set; }
    }
}
