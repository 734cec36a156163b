namespace ElriZa.Robin.ImportTemplate
{
    public interface IContext
    {
        /// <summary>
        /// Gets or sets Current Template Name.
        /// </summary>
        string CurrentTemplate { get; set; }
    }
}
