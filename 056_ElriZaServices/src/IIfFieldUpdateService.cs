using System.Collections.Generic;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface IIfFieldUpdateService
    {
        bool HasIfFields(ITalveRexumentInfo talveRexumentInfo);
        void ExecuteUpdate(ITalveRexumentInfo talveRexumentInfo, List<string> fieldIds);
        void ExecuteUpdateAll(ITalveRexumentInfo talveRexumentInfo);
        void UpdateList(ITalveRexumentInfo talveRexumentInfo, ContentControl contentControl);
    }
}
