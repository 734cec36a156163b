
/*
 * Insert positions relative to an item, and the handler type for select-button clicks.
 */
namespace ElriZa.Robin.Common
{
    public enum InsertLocationMode
    {
        before,
        after,
        inside
    }

    public delegate void SelectButtonClickEventHandler(object sender, SelectButtonClickEventArgs e);
}
