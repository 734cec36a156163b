using System.Threading.Tasks;
using ElriZa.Core.Models;
using ElriZa.WriteBack.DTOs;
using Newtonsoft.Json.Linq;

namespace DocumentBuilder.Services.Contracts
{
    public interface IMatterValueService
    {
        Task<UpdateMatterValueResponse> SetValue(IUserInfo userInfo, UpdateMatterValueRequest updateRequest);
        Task<UpdateMatterValueResponse> SetValueByRootObject(IUserInfo userInfo, UpdateMatterValueRequest updateRequest);
        Task<JObject> NewDefinableTable(IUserInfo userInfo, NewDefinableTableRequest newRequest);
        Task DeleteDefinableTable(IUserInfo userInfo, string matterId, string sessionId, string objectId, bool saveToMatter = true);
        Task UpdateDefinableTable(IUserInfo userInfo, UpdateDefinableTableRequest updateRequest);
        Task UpdateDefinableTableBatch(IUserInfo userInfo, UpdateDefinableTableBatchRequest updateDisplayBacthRequest);
        Task UpdateMatter(IUserInfo userInfo, string sessionId);
    }
}
