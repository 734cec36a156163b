using ElriZa.Services;
namespace ElriZa.Robin.ImportTemplate
{
    public interface IContext
    {
        TalveRexumentInfo CurrentTalveRexumentInfo { get; set; }
        /// <summary>
        /// Gets or sets Current Template Name.
        /// </summary>
        string CurrentTemplate { get; set; }
    }
}
