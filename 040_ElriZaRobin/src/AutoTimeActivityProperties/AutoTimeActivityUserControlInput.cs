/*
 * Carries the data the control starts from: token, staff id, timer state, ribbon action and
 * current document. It implements IContext, and the module's mapper copies it onto the shared
 * context.
 */
using ElriZa.Robin.PrismCommon;
using Prism.Events;
using System;

namespace ElriZa.Robin.AutoTimeActivityProperties
{
    public class AutoTimeActivityUserControlInput : WindowInputBase, IContext
    {
        public string AccessToken { get; set; }
        public string TimeRecordingStaffId { get; set; }
        public TimeSpan TimeElapsed { get; set; }
        public TimeSpan OriginalElapsedTimeWhenPaused { get; set; }
        public bool IsTimerRunning { get; set; }
        public string RibbonAction { get; set; }
        public bool IsInitiallyPausedFromRibbon {  get; set; }
        public ElriZa.Services.TalveRexumentInfo CurrentDocument { get; set; }
    }
}
