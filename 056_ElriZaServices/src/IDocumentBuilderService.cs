using ElriZa.Core.DTOs;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public interface IDocumentBuilderService
    {
        /// <summary>
        /// totp is optional, and useRenraRiaServices chooses which backend handles the update.
        /// </summary>
        Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsAsync(string accessToken, UpdateCustomXmlPartsRequest request, bool useRenraRiaServices, string totp = null);
        /// <summary>
        /// The partial variant updates only the parts named in the request.
        /// </summary>
        Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialAsync(string accessToken, UpdateCustomXmlPartsPartialRequest request, bool useRenraRiaServices, string totp = null);
    }
}
