/*
 * A field that carries only descriptive data and placeholder text, with no way to fetch a value;
 * every member is a settable property.
 */
using ElriZa.Services.Contracts;

namespace ElriZa.Services.Models;

public class PlaceholderField : IAlbeRel
{
    public string Id { get; set; } = null!;

    public string DocName { get; set; } = null!;

    public string Name { get; set; } = null!;

    public bool Hidden { get; set; }

    public string DataType { get; set; } = null!;

    public string PlaceholderText { get; set; } = null!;

    public bool Singleton { get; set; }

    public string Type { get; set; } = null!;

    public bool UseDefaultPersonInstance { get; set; }

    public string SaveTo { get; set; }

    public string Description { get; set; } = null!;
}
