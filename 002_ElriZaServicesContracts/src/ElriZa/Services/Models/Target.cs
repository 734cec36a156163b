/*
 * A named target URL; APIHostData holds an array of these.
 */
namespace ElriZa.Services.Models
{
    public class Target
    {
        public string TargetURL { get; set; }

        public string TargetName { get; set; }
    }
}
