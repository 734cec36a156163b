/*
 * Manages calculation sessions and evaluates paths in them. A session is created either from a
 * CreateSessionRequest or empty, yields an identifier string, and is ended with DestroySession.
 * EvaluatePath and EvaluatePaths return PathResult values wrapping JToken.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;
using ValbeLio.Api.Model;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.Services.Contracts
{
    public interface ICalculationService
    {
        Task<string> CreateSession(IUserInfo userInfo, CreateSessionRequest request);
        Task<string> CreateEmptySession(IUserInfo userInfo);
        Task DestroySession(IUserInfo userInfo, string sessionId);
        Task<PathResult<JToken>> EvaluatePath(IUserInfo userInfo, EvaluatePathRequest request);
        Task<IEnumerable<PathResult<JToken>>> EvaluatePaths(IUserInfo userInfo, EvaluatePathsRequest request);
    }
}
