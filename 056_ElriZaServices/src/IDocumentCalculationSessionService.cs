/*
 * Async contract for initialising, removing and updating calculations by function name, plus a
 * synchronous way to get a LeapFunction's text.
 */
using System.Threading.Tasks;
using ElriZa.Content.Models;

namespace ElriZa.Services
{
    public interface IDocumentCalculationSessionService
    {
        Task InitializeCalculations();
        Task RemoveCalculation(string fnName);
        Task UpdateCalculation(LeapFunction calculation, string oldFnName);
        string GetFnText(LeapFunction func);
    }
}
