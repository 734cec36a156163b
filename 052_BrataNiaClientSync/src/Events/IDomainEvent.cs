namespace BrataNia.Client.Sync.Events
{
    /// <summary>
    /// Marks a class as an event that DomainEvents raises to its subscribers.
    /// </summary>
    public interface IDomainEvent
    {
    }
}
