/*
 * Declares an empty public class in the evaluator namespace.
 */
namespace ElriZa.Content.Evaluator
{
    public class FunctionEvaluator
    {
    }
}
