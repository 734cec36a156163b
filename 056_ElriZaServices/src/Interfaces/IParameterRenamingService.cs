/*
 * From an IValueSource, returns renamed references as strings and renamed LeapAskPromptParameters.
 */
using ElriZa.Content.Models;
using System.Collections.Generic;

namespace ElriZa.Services.Interfaces
{
    public interface IParameterRenamingService
    {
        List<string>RenameReferences(IValueSource valueSource);
        List<LeapAskPromptParameter> RenamedPromptParameters(IValueSource valueSource);
    }
}
