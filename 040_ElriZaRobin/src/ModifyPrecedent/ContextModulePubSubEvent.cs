/*
 * Defines the modify-precedent window's shared Context, the caller's input, the result handed back
 * and the close event.
 */
using Prism.Events;

namespace ElriZa.Robin.ModifyPrecedent
{
    #region context
    public class Context : IContext
    {
        public bool AutomatedCloseInProgress { get; set; }
        public string ChangeReason { get; set; }
        public string PrecedentChangeFlag { get; set; }
        public bool UpdateWarning { get; set; }
        public bool IsPrecedent { get; set; }

        /// <summary>
        /// Of these two classes only Context declares WindowTitle; the view model reads it for the
        /// window title and for its message boxes.
        /// </summary>
        public string WindowTitle { get; set; }
    }
    #endregion
    #region Input
    public class ModifyPrecedentInput : PrismCommon.WindowInputBase, IContext
    {
        public bool AutomatedCloseInProgress { get; set; }
        public string ChangeReason { get; set; }
        public string PrecedentChangeFlag { get; set; }
        public bool UpdateWarning { get; set; }
        public bool IsPrecedent { get; set; }

    }
    #endregion
    #region Output
    public class ModifyPrecedentOutput
    {
        public string ChangeReason { get; set; }
        public string PrecedentChangeFlag { get; set; }
    }
    #endregion

    #region CloseWindowEvent 
    /// <summary>
    /// A payload of true means OK and false means cancel; the window uses it as its DialogResult.
    /// </summary>
    public class CloseWindowEvent : PubSubEvent<bool>
    {
    }
    #endregion
}
