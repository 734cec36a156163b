/*
 * Mutable settings holding a process id and two pipe name strings.
 */
namespace  AutomationCore.Domain;

public class AutomationCoreSettings
{
    public int ProcessId { get; set; }
    public string PipeIn { get; set; }
    public string PipeOut { get; set; }
}
