/*
 * Marks whether a mapping is for a question's default answer or for its conditions.
 */
namespace ElriZa.Robin.Questions
{
    public enum MappingCaller
    {
        DefaultAnswer,
        Conditions
    }
}
