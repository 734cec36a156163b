/*
 * Plain record of a container's name and id plus Hidden and Deleted flags, with no logic.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class ContainerInfo
    {
        public string ContainerName { get; set; }
        public string ContainerId { get; set; }
        public bool Hidden { get; set; }
        public bool Deleted { get; set; }
    }
}
