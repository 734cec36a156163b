/*
 * Reads every row of a Staff table through a connection from the injected SQLite service, maps the
 * rows into DTOs with Dapper, and works out display initials for a staff entry. Both public
 * methods catch and log any exception, then return a default value instead: an empty list or an
 * empty string. When an entry has no stored initials, they are built from the name by a regex that
 * keeps the first non-space character of each word.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using Dapper;

namespace ElriZa.Services
{
    public class SqliteStaffInfoListService : ISqliteStaffInfoListService
    {
        private const string TableName = "Staff";
        private readonly ISqliteService _sqliteService;

        private readonly ILogger _logger;

        public SqliteStaffInfoListService(ISqliteService sqliteService)
        {
            _logger = LoggerFactory.Create<SqliteStaffInfoListService>();
            _sqliteService = sqliteService;
        }

        public async Task<List<StaffInfoListDTO>> GetStaffInfoList()
        {
            var staff = new List<StaffInfoListDTO>();
            try
            {
                using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
                {
                    // If the table is absent, the query is skipped and an empty list is returned
                    // rather than an error.
                    if (await _sqliteService.TableExists(connection, TableName))
                    {
                        var query = $"SELECT * FROM {TableName}";
                        var queryResult = await connection.QueryAsync(query).ConfigureAwait(false);

                        if (queryResult != null && queryResult.Any())
                        {
                            // Columns are read from dynamic rows, and a DeleteCode value that
                            // Convert.ToBoolean rejects throws into the catch below.
                            staff.AddRange(queryResult.Select(item => new StaffInfoListDTO
                            {
                                StaffId = item.StaffId,
                                UserId = item.UserId,
                                Name = item.Name,
                                Initials = item.Initials,
                                DeleteCode = Convert.ToBoolean(item.DeleteCode)
                            }));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }
            return staff;
        }

        public string GetStaffInitials(StaffInfoListDTO dto)
        {
            var staffInitials = string.Empty;

            try
            {
                // An entry with no StaffId gives an empty string, even if it has initials or a
                // name.
                if (dto.StaffId != null)
                {
                    staffInitials = string.IsNullOrWhiteSpace(dto.Initials) ? GetStaffInitials(dto.Name) : dto.Initials;
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return staffInitials;
        }

        private static string GetStaffInitials(string name)
        {
            // Each word plus its surrounding spaces becomes its first character, so "  john  smith
            // " becomes "js" and then "JS". A null name throws, and the public caller catches and
            // logs it.
            var rex = new Regex(@"\s*([^\s])[^\s]*\s*");
            return rex.Replace(name, "$1").ToUpper();
        }
    }
}
