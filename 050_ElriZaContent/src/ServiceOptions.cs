/*
 * Carries the Culture string that the content registrations pass to each SelriTixter.
 */
namespace ElriZa.Content
{
    public class ServiceOptions
    {
        public string Culture { get; set; }
    }
}
