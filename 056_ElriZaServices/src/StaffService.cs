/*
 * Fetches the firm's staff list from the docs API and turns it into Staff objects sorted by full
 * name. GetActiveStaffList sends a GET to the configured DocsApi base plus "/api/v1/staff", with
 * headers added by ApiRequestHelper from the access token and token service. It deserializes the
 * JSON body into the private DTO classes and maps each entry through CreateStaffFromDto. Any
 * failure is logged, and the caller gets null instead of an exception.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class StaffService : IStaffService
    {
        private readonly ILogger _logger;
        private readonly IDnsConfigService _dnsConfigService;
        private readonly ITokenService _tokenService;

        public StaffService(IDnsConfigService dnsConfigService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<StaffService>();
            _dnsConfigService = dnsConfigService;
            _tokenService = tokenService;
        }

        public async Task<List<Staff>> GetActiveStaffList(string accessToken)
        {
            // Stays null unless the call succeeds and the body carries a staffList, so callers
            // must treat null as "no data". An empty "staffList": [] still gives an empty list.
            List<Staff> staffList = null;

            try
            {
                var endpoint = _dnsConfigService.DocsApi + "/api/v1/staff";
                var request = new HttpRequestMessage { RequestUri = new Uri(endpoint) };
                ApiRequestHelper.ApplyDefaultRequestHeaders(request, accessToken, _tokenService);
                request.Method = HttpMethod.Get;

                using (HttpClient client = new HttpClient())
                {
                    var response = await client.SendAsync(request);
                    if (response.IsSuccessStatusCode)
                    {
                        var responseString = await response.Content.ReadAsStringAsync();
                        var firmStaffDto = JsonConvert.DeserializeObject<FirmStaffDto>(responseString);

                        // A body with no staffList property leaves the result null. A body of
                        // literal null makes firmStaffDto null and throws here, which the catch
                        // turns into a logged error and a null return.
                        if (firmStaffDto.staffList != null)
                        {
                            // Sorting runs after mapping, so it uses the joined name: "Ann Zed"
                            // comes before "Bob Adams".
                            staffList = firmStaffDto.staffList
                                            .Select(CreateStaffFromDto)
                                            .OrderBy(a => a.Name)
                                            .ToList();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return staffList;
        }


        /// <summary>
        /// Joins first and last name with one space. A null part becomes empty, so a missing last
        /// name gives "Ann " with a trailing space.
        /// </summary>
        private Staff CreateStaffFromDto(StaffDto dto)
        {
            return new Staff
            {
                StaffId = dto.staffId,
                IsAutoTime = dto.autoTime,
                Name = $"{dto.firstName} {dto.lastName}",
            };
        }

        #region json deserialization models

        class StaffDto
        {
            public string firstName { get; set; }
            public string lastName { get; set; }
            public bool autoTime { get; set; }
            public string staffId { get; set; }
        }

        class FirmStaffDto
        {
            public List<StaffDto> staffList { get; set; }
        }
        #endregion

    }
}
