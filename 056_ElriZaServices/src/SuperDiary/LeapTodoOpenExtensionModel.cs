/*
 * Plain data holder for an open extension: an id, extension name and properties.
 */
namespace ElriZa.Services.SuperDiary
{
    public class LeapTodoOpenExtensionModel
    {
        public string? Id { get; set; }
        public string? ExtensionName { get; set; }
        public LeapTodoOpenExtensionModelProperties? Properties { get; set; }
    }
}
