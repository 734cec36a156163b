/*
 * Detects cycles among value sources by walking dependencies depth-first from every source,
 * keeping the current path on a stack. When a dependency id is already on the path, it throws
 * CircularDependencyException, carrying the sources in the cycle and a message that lists them.
 * Dependency ids with no matching source are ignored. GetDependencies is called on each source
 * before its Dependencies list is read.
 */
using ElriZa.Content.Evaluator.Exceptions;
using ElriZa.Content.Models;
using System.Collections.Generic;
using System.Linq;

namespace ElriZa.Content.Evaluator
{
    public class CircularDependencyChecker
    {
        public static void CheckForCircularDependency(Dictionary<string, IValueSource> valueSources)
        {
            foreach (var item in valueSources.Values)
            {
                // Each source starts with a fresh stack, and nothing is remembered between starts,
                // so shared dependencies are walked again from every source.
                Stack<IValueSource> visitedSources = new Stack<IValueSource>();
                CheckCircularDependency(visitedSources, item, valueSources);
            }
        }

        private static void CheckCircularDependency(Stack<IValueSource> visitedSources, IValueSource current, Dictionary<string, IValueSource> ValueSources)
        {

            //Add current node to be visited
            current.GetDependencies();
            // A source with no dependencies is never pushed, since it cannot close a cycle.
            if (current.Dependencies.Count > 0)
            {
                visitedSources.Push(current);

                foreach (string dependency in current.Dependencies)
                {
                    //If an item is already in visited list, there is circular dependency.
                    var visitedDependency = visitedSources.FirstOrDefault(a => a.Id == dependency);

                    if (visitedDependency != null)
                    {
                        // The dictionary is looked up by the dependency id while the path is
                        // matched on Id, so keys must equal the sources' Ids or this lookup
                        // throws.
                        var source = ValueSources[dependency];
                        var involvedSources = GetInvolvedSources(visitedSources, source);
                        var message = CircularDependencyException.GenerateErrorMessage(involvedSources);
                        throw new CircularDependencyException(message, involvedSources);
                    }
                    //If an item has not yet been visited, progress backwards up the tree visiting dependents.
                    if (ValueSources.ContainsKey(dependency))
                    {
                        var source = ValueSources[dependency];
                        CheckCircularDependency(visitedSources, source, ValueSources);
                    }
                }

                // Popping after all dependencies are checked keeps the stack holding only the
                // current path.
                visitedSources.Pop();
            }
        }
        /// <summary>
        /// Pops the path until it reaches the repeated source, pushing each one onto a new stack
        /// with the repeated source at the bottom. Example: path A→B→C where C depends on A gives
        /// the stack top C,B,A; the result reads A, B, C, A from the top.
        /// </summary>
        private static Stack<IValueSource> GetInvolvedSources(Stack<IValueSource> visitedSources, IValueSource current)
        {
            var involvedSources = new Stack<IValueSource>();
            involvedSources.Push(current);
            bool found = false;
            while (!found)
            {
                var visted = visitedSources.Pop();
                if (visted.Id == current.Id)
                {
                    found = true;
                }
                involvedSources.Push(visted);
            }
            return involvedSources;
        }
    }
}
