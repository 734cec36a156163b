/*
 * Loads the people linked to one card by joining PersonList to CardPerson on PersonId. Both tables
 * must exist before the query runs, and matching rows are mapped into PersonListDTO objects. The
 * method never throws: missing tables, no matches and logged exceptions all leave the returned
 * list empty.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;

namespace ElriZa.Services
{
    public class SqlitePersonListService : ISqlitePersonListService
    {
        private const string TableName = "PersonList";
        private const string CardPersonTableName = "CardPerson";

        private readonly ISqliteService _sqliteService;
        private readonly ILogger _logger;

        public SqlitePersonListService(ISqliteService sqliteService)
        {
            _logger = LoggerFactory.Create<SqlitePersonListService>();

            _sqliteService = sqliteService;
        }

        public async Task<List<PersonListDTO>> GetPersonListForCard(string cardId)
        {
            var persons = new List<PersonListDTO>();

            try
            {
                using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
                {
                    // The join needs both tables, so the query is skipped when either is absent
                    // rather than letting it fail.
                    var tables = new List<string> { TableName, CardPersonTableName };

                    if (await _sqliteService.TablesExist(connection, tables))
                    {
                        // The card id is bound through the @CardId parameter from an anonymous
                        // object, not concatenated into the SQL.
                        var sql = @"SELECT P.* FROM PersonList P JOIN CardPerson CP ON P.PersonId = CP.PersonId WHERE CP.CardId = @CardId";

                        var result = await connection.QueryAsync(sql, new { CardId = cardId }).ConfigureAwait(false);

                        if (result != null && result.Any())
                        {
                            // Rows are dynamic, so DeleteCode and Version go through
                            // Convert.ToInt32 to turn the stored numeric value into int. A value
                            // out of int range throws and is logged by the catch below.
                            persons.AddRange(result.Select(item => new PersonListDTO
                            {
                                PersonId = item.PersonId,
                                Salutation = item.Salutation,
                                FirstName = item.FirstName,
                                LastName = item.LastName,
                                DeleteCode = Convert.ToInt32(item.DeleteCode),
                                Version = Convert.ToInt32(item.Version)
                            }));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            // The caller always gets a list, never null, even after an error.
            return persons;
        }
    }
}
