/*
 * Keeps the current matter context, fetched with the remembered project id and test flag. When the
 * project lookup returns null, the context is fetched again without a project. In that case a flag
 * records that the fallback is in use, and a warning text names the project.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class MatterContextService : IMatterContextService
    {
        private readonly IDocsApiService _docsApiService;
        private readonly ITokenService _tokenService;
        private MatterContextDTO _matterContext;
        private bool _usingProjectMatterContext = true;
        /// <summary>
        /// Defaults used until a call supplies values: project id "Live" and not a test project.
        /// </summary>
        private string _projectId = "Live";
        private bool _testProject;
        private string _nonProjectMatterContextWarning;

        public MatterContextService(IDocsApiService docsApiService, ITokenService tokenService)
        {
            _docsApiService = docsApiService;
            _tokenService = tokenService;
        }

        public MatterContextDTO MatterContext
        {
            get
            {
                return _matterContext;
            }
        }

        public bool UsingProjectMatterContext
        {
            get
            {
                return _usingProjectMatterContext;
            }
        }

        public string NonProjectMatterContextWarning
        {
            get
            {
                return _nonProjectMatterContextWarning;
            }
        }

        public async Task UpdateMatterContext(string matterId, string projectId = null, bool? testProject = null)
        {
            // Null arguments keep earlier values: after ("m1", "P2", true), a call with only "m2"
            // queries P2 as a test project again.
            _projectId = projectId ?? _projectId;
            _testProject = testProject ?? _testProject;
            _nonProjectMatterContextWarning = "Automation was unable to retrieve the matter context for RenraRia project " + _projectId + " and is instead using the matter context from the Live project.";

            _matterContext = await _docsApiService.GetMatterContext(_tokenService.CurrentToken.AuthToken, matterId, _projectId, _testProject);

            if (_matterContext == null)
            {
                _matterContext = await _docsApiService.GetMatterContext(_tokenService.CurrentToken.AuthToken, matterId, null, false);
                _usingProjectMatterContext = false;
            }
        }
    }
}
