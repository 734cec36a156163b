/*
 * Context for modifying a precedent: automated-close, precedent and update-warning flags, the
 * change reason and change flag, and title.
 */
namespace ElriZa.Robin.ModifyPrecedent
{
    public interface IContext
    {
        bool AutomatedCloseInProgress { get; set; }

        string ChangeReason { get; set; }

        string PrecedentChangeFlag { get; set; }

        bool UpdateWarning { get; set; }

        bool IsPrecedent { get; set; }

        string WindowTitle { get; set; }
    }
}
