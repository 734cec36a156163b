using Prism.Events;

namespace ElriZa.Robin.ImportTemplate
{
    /// <summary>
    /// Holds the template path for the import module.
    /// </summary>
    public class Context : IContext
    {
        public string CurrentTemplate { get; set; }
    }
}
