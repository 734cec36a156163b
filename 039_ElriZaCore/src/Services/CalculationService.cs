/*
 * Maps request objects to a DocumentBuilderContext through the mapper service and hands them to
 * the value service, which evaluates paths and creates or destroys sessions. Beyond the injected
 * services the class holds no state of its own, and results from the value service are returned
 * unchanged. An empty session is built instead from a fixed blank matter JSON stamped with the
 * caller's firm id.
 */
using ElriZa.Core.Services.Contracts;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using ElriZa.Core.Models;
using ElriZa.Core.DTOs;
using ValbeLio.Api.Model;

namespace ElriZa.Core.Services
{
    public class CalculationService : ICalculationService
    {
        private readonly IValueService _valueService;
        private readonly ILogger<CalculationService> _logger; 
        private readonly IMapperService _mapper;

        public CalculationService(
            ILogger<CalculationService> logger,
            IValueService valueService, IMapperService mapper)
        {
            _logger = logger;
            _valueService = valueService;
            _mapper = mapper;
        }

        /// <summary>
        /// request.Path is passed on its own, alongside the context mapped from the whole request.
        /// </summary>
        public async Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, EvaluatePathRequest request)
        {
            var context = _mapper.Map<DocumentBuilderContext>(request);

            var result = await _valueService.EvaluatePath(
                userInfo,
                request.Path, 
                context);

            return result;
        }

        public async Task<IEnumerable<PathResult<JToken>>> EvaluatePaths(IUserInfo userInfo, EvaluatePathsRequest request)
        {
            var context = _mapper.Map<DocumentBuilderContext>(request);

            var result = await _valueService.EvaluatePaths(
                userInfo,
                request.Paths,
                context);

            return result;
        }

        /// <summary>
        /// Returns whatever string the value service yields for the new session; the same false
        /// flag is passed in CreateEmptySession.
        /// </summary>
        public async Task<string> CreateSession(IUserInfo userInfo, CreateSessionRequest request)
        {
            _logger.LogInformation("Creating session");

            var context = _mapper.Map<DocumentBuilderContext>(request);

            var result = await _valueService.CreateSession(
                userInfo,
                context,
                false);

            return result;
        }

        public async Task<string> CreateEmptySession(IUserInfo userInfo)
        {
            _logger.LogInformation("Creating empty session");

            // Blank matter with empty lists; the firm id placeholder is filled in below.
            string blankMatterJson = @"{                     
                        ""matter"": {                                  
                                    ""__firmId"": ""[FIRM_ID]"",
                    ""definableTableList"": [],
                    ""cardList"": [],
                    ""__className"": ""Matter""      
                },
                ""people"": [],
                ""definableTables"": [],
                ""matterCards"": [],
                ""cards"": []
               }";

            // The id is written inside quotes, so it becomes a JSON string: FirmId 42 gives
            // "__firmId": "42".
            blankMatterJson = blankMatterJson.Replace("[FIRM_ID]", userInfo.FirmId.ToString());
            // Line breaks are stripped so the JSON is one line; spaces between tokens are left in.
            blankMatterJson = blankMatterJson.Replace("\r", "");
            blankMatterJson = blankMatterJson.Replace("\n", "");

            // Only MatterJson is set; every other context member keeps its default.
            var context = new DocumentBuilderContext()
            {
                MatterJson = blankMatterJson,

            };

            var result = await _valueService.CreateSession(
                userInfo,
                context,
                false);

            return result;
        }

        /// <summary>
        /// Ends the session by id through the value service; nothing is returned.
        /// </summary>
        public async Task DestroySession(IUserInfo userInfo, string sessionId)
        {
            await _valueService.DestroySession(
                userInfo,
                sessionId);
        }
    }
}
