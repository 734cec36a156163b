/*
 * Builds DependenciesClipboardData from a list of LeapAsks or LeapFunctions, and produces a
 * missing-dependencies message from that data or from a single ask or function.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;

namespace ElriZa.Services
{
    public interface IDependenciesService
    {
        DependenciesClipboardData RetrieveLeapAsksHierarchy(IList<LeapAsk> leapAsks);
        DependenciesClipboardData RetrieveLeapFunctionsHierarchy(IList<LeapFunction> leapFunctions);
        string GetMissingDependenciesMessage(DependenciesClipboardData data);
        string GetMissingDependenciesMessage(LeapFunction leapFunction);
        string GetMissingDependenciesMessage(LeapAsk leapAsk);
    }
}
