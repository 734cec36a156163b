/*
 * Pairs a value of any type with a display name.
 */
namespace ElriZa.Content.Models
{
    public class ListItem<T>
    {
        public T Value { get; set; }
        public string Name { get; set; }
    }
}
