/*
 * Result type with one settable string for the newly selected container id.
 */
namespace ElriZa.Robin.ApplyContainer
{
    public class ApplyContainerOutput
    {
        public string NewSelectedContainerId { get; set; }
    }
}
