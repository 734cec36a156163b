namespace ElriZa.Robin.RenameDocument
{
    public interface IContext
    {
        /// <summary>
        /// Gets or sets the DocumentName.
        /// </summary>
        string DocumentName { get; set; }

        /// <summary>
        /// Gets or sets the Description.
        /// </summary>
        string Description { get; set; }

        /// <summary>
        /// Gets or sets the WindowTitle.
        /// </summary>
        string WindowTitle { get; set; }
    }
}
