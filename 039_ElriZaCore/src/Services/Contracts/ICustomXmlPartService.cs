/*
 * Updates custom XML parts for a user, either in full from an UpdateCustomXmlPartsRequest or
 * partially from an UpdateCustomXmlPartsPartialRequest. Each kind has a plain variant and a
 * WithChangedFields variant, and the dynamic variant also returns matter field dependencies. Every
 * method defaults isBase64Encoded to true, so callers sending raw XML must pass false.
 */
using System.Threading.Tasks;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;

namespace ElriZa.Core.Services.Contracts
{
    public interface ICustomXmlPartService
    {
        Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsWithChangedFieldsAsync(IUserInfo userInfo,
            UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true);
        
        Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialWithChangedFieldsAsync(IUserInfo userInfo,
            UpdateCustomXmlPartsPartialRequest request, bool isBase64Encoded = true);
        
        Task<UpdateCustomXmlPartsResponse> UpdateCustomXmlPartsAsync(IUserInfo userInfo,
            UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true);
        
        Task<UpdateCustomXmlPartsPartialResponse> UpdateCustomXmlPartsPartialAsync(IUserInfo userInfo,
            UpdateCustomXmlPartsPartialRequest request, bool isBase64Encoded = true);

        Task<UpdateCustomXmlPartsFieldsResponse> UpdateCustomXmlPartsDynamicAsync(IUserInfo userInfo,
            UpdateCustomXmlPartsRequest request, bool isBase64Encoded = true);
    }
}
