/*
 * Gathers type definitions for the code editor by reading two typings files whose paths come from
 * the path service. It returns their contents joined, class typings first and calc typings second,
 * with nothing inserted between them.
 */
using System;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    public class CodeEditorService : ICodeEditorService
    {
        private readonly ILogger _logger;
        private readonly ILeapPathService _leapPathService;

        public CodeEditorService(
            ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<CodeEditorService>();
            _leapPathService = leapPathService;
        }

        public async Task<string> GetTypings(bool contentDevelopmentEnabled)
        {
            string classTypings = await GetClassTypings(contentDevelopmentEnabled);
            string calcTypings = await GetCalcTypings();

            return classTypings + calcTypings;
        }

        private Task<string> GetClassTypings(bool contentDevelopmentEnabled)
        {
            var typings = "";
            try
            {
                // The path depends on the content-development flag, and the whole file is read as
                // UTF-8.
                using (StreamReader reader = new StreamReader(_leapPathService.ClassTypingsPath(contentDevelopmentEnabled), Encoding.UTF8))
                {
                    typings += reader.ReadToEnd();
                }
            }
            catch (Exception e)
            {
                // A missing or unreadable file only logs a warning and leaves this part as an
                // empty string, so GetTypings still returns the other file's text.
                _logger.Warning(e, "No LEAPTypings.d.ts found.");
            }
            // The file is read synchronously and the text is wrapped in an already completed task,
            // so awaiting it never yields.
            return Task.FromResult(typings);
        }

        private Task<string> GetCalcTypings()
        {
            var typings = "";
            try
            {
                using (StreamReader reader = new StreamReader(_leapPathService.CalcTypingsPath, Encoding.UTF8))
                {
                    typings += reader.ReadToEnd();
                }
            }
            catch (Exception e)
            {
                _logger.Warning(e, "No valbelio.d.ts found.");
            }
            return Task.FromResult(typings);
        }
    }
}
