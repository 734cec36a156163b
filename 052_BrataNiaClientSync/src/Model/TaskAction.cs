/*
 * The kinds of change made to a task: add, update, remove or move.
 */
namespace BrataNia.Client.Sync.Model
{
    public enum TaskAction
    {
        AddTask,
        UpdateTask,
        RemoveTask,
        MoveTask
    }
}
