/*
 * Snapshot of the last detected input: when it happened and whether it came from mouse or
 * keyboard.
 */
namespace ElriZa.Services
{
    using System;

    public class LastInputInfo
    {
        public DateTime LastInputTime { get; set; }
        public string InputType { get; set; }
    }

}
