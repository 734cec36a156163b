/*
 * Decides whether a matter list should show its state column. It first asks the database how many
 * distinct State values MatterList holds and hides the column when there is exactly one. In every
 * other case, including a database error, it reads the ShowState flag from the user's preferences
 * XML file. That file is located from the user id in the token. Errors at either step are logged
 * and never thrown, and the final default is to show the column.
 */
using System;
using System.Data.SQLite;
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;

namespace ElriZa.Services
{
    public class SqliteMatterStateService : IMatterStateService
    {
        public readonly ILeapPathService _leapPathService;
        private readonly ISqliteService _sqliteService;
        private readonly ITokenService _tokenService;
        private readonly ILogger _logger;

        public SqliteMatterStateService(ILeapPathService leapPathService, ISqliteService sqliteService, ITokenService tokenService)
        {
            _logger = LoggerFactory.Create<SqliteMatterStateService>();

            _leapPathService = leapPathService;
            _sqliteService = sqliteService;
            _tokenService = tokenService;
        }

        public bool ShowStateColumn(string token)
        {
            // try sqlite first
            try
            {
                using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
                {
                    // COUNT(DISTINCT State) skips NULL states, so an empty table gives 0. For
                    // example, rows all "Open" give 1 and hide the column, while 0 or 2 or more
                    // fall through to the preferences.
                    var distinctStateCount = connection.ExecuteScalar("SELECT COUNT(DISTINCT State) FROM MatterList");
                    connection.Close();

                    if (distinctStateCount != null)
                    {
                        // The scalar comes back as an object, so it is parsed through its string
                        // form to get an int whatever numeric type the provider returned.
                        if (int.TryParse(distinctStateCount.ToString(), out var count))
                        {
                            if (count == 1)
                            {
                                return false;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A database failure only skips the distinct-state check, so control still reaches
                // the preference fallback.
                _logger.Error(ex);
            }

            // fallback to user preferences
            try
            {
                var userInfo = new UserInfoFromToken(token);
                userInfo.TOTP = _tokenService.GenerateTOTP();

                var element = XMLUtil.LoadXMLFile(_leapPathService.UserPrefsXMLPath(userInfo.UserId.ToString()))?
                    .Element("Preferences")?.Element("MatterList_User")?.Element("ShowState");

                // A missing file, Preferences, MatterList_User or ShowState element yields null
                // and means show; otherwise the element text decides.
                return element == null || element.Value.ToBoolean();
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
                // Any failure while reading preferences also defaults to showing the column.
                return true;
            }
        }
    }
}
