/*
 * Reads every row of the MatterList table over a connection opened by the injected SQLite service
 * and maps each dynamic Dapper row to a MatterListDTO. The table's existence is checked before
 * querying, so a missing table gives an empty list instead of a query error. Exceptions are logged
 * and swallowed, so callers get a list back rather than an exception.
 */
#nullable enable
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ElriZa.Services
{
    public class SqliteMatterListService : ISqliteMatterListService
    {
        /// <summary>
        /// Constant, so the interpolated SELECT below always targets this one table.
        /// </summary>
        private const string TableName = "MatterList";
        private readonly Contracts.ISqliteService _sqliteService;
        private readonly ILogger _logger;

        public SqliteMatterListService(ISqliteService sqliteService)
        {
            // The logger comes from the static factory rather than the constructor, so only the
            // SQLite service needs supplying.
            _logger = LoggerFactory.Create<SqliteMatterListService>();
            _sqliteService = sqliteService;
        }

        public async Task<List<MatterListDTO>> GetMatterList()
        {
            List<MatterListDTO> matters = new();
            try
            {
                // The using declaration disposes the connection when the method exits, including
                // when an exception reaches the catch block.
                using var connection = _sqliteService.ConnectToUserAndLeapDatabases();
                // Skipping the query when the table is absent leaves matters empty rather than
                // raising a no-such-table error.
                if (await _sqliteService.TableExists(connection, TableName))
                {
                    var query = $"SELECT * FROM {TableName}";
                    var results = await connection.QueryAsync(query).ConfigureAwait(false);

                    // Null and empty results both fall through to return the empty list.
                    if (results != null && results.Any())
                    {
                        // Integer flag columns go through Convert.ToInt32 then Convert.ToBoolean,
                        // so 0 becomes false and any nonzero value, such as 1, becomes true. A
                        // blank or whitespace InstructionDate becomes null instead of failing to
                        // parse. Some column names differ from the property names, such as
                        // LastUpdate for LastUpdateTime and DefaultTaxCode_GST for
                        // DefaultTaxCodeGST. A value that fails conversion throws into the catch
                        // below.
                        matters.AddRange(results.Select(item => new MatterListDTO
                        {
                            MatterId = item.MatterId,
                            Type = item.Type,
                            State = item.State,
                            DeleteCode = Convert.ToInt32(item.DeleteCode),
                            LastUpdateTime = Convert.ToDateTime(item.LastUpdate),
                            OtherRefs = item.OtherRefs,
                            FileNumber = item.FileNumber,
                            Status = item.Status,
                            Staff = item.Staff,
                            Responsible = item.Responsible,
                            ResponsibleAccess = Convert.ToBoolean(Convert.ToInt32(item.ResponsibleAccess)),
                            Acting = item.Acting,
                            ActingAccess = Convert.ToBoolean(Convert.ToInt32(item.ActingAccess)),
                            Assisting = item.Assisting,
                            AssistingAccess = Convert.ToBoolean(Convert.ToInt32(item.AssistingAccess)),
                            Credit = item.Credit,
                            CreditAccess = Convert.ToBoolean(Convert.ToInt32(item.CreditAccess)),
                            InstructionDate = !string.IsNullOrWhiteSpace(item.InstructionDate)
                                ? Convert.ToDateTime(item.InstructionDate)
                                : null,
                            DescriptionFirst = item.DescriptionFirst,
                            DescriptionSecond = item.DescriptionSecond,
                            DescriptionLong = item.DescriptionLong,
                            CustomDescription = item.CustomDescription,
                            SubstitutionClient = item.SubstitutionClient,
                            SubstitutionOtherSide = item.SubstitutionOtherSide,
                            SubstitutionOtherSideSolicitor = item.SubstitutionOtherSideSolicitor,
                            SubstitutionOtherSideInsurer = item.SubstitutionOtherSideInsurer,
                            ACLEnabled = Convert.ToBoolean(Convert.ToInt32(item.ACLEnabled)),
                            IsCurrent = Convert.ToBoolean(Convert.ToInt32(item.IsCurrent)),
                            TaxFree = Convert.ToBoolean(Convert.ToInt32(item.TaxFree)),
                            BillingCategoryId = item.BillingCategoryId,
                            LABillingMode = Convert.ToInt32(item.LABillingMode),
                            LABillingStage = Convert.ToInt32(item.LABillingStage),
                            LAIsLegalAidMatter = Convert.ToBoolean(Convert.ToInt32(item.LAIsLegalAidMatter)),
                            DefaultTaxCodeIncomeGST = item.DefaultTaxCode_IncomeGST,
                            DefaultTaxCodeExpenseGST = item.DefaultTaxCode_ExpenseGST,
                            DefaultTaxCodeGST = item.DefaultTaxCode_GST,
                            InstanceGuid = item.InstanceGuid,
                            Version = Convert.ToInt32(item.Version)
                        }));
                    }
                }
            }
            catch (Exception ex)
            {
                // The error is only logged, so execution continues to the return with whatever the
                // list holds.
                _logger.Error(ex);
            }

            // Empty when the table is missing, holds no rows, or the query fails.
            return matters;
        }
    }
}
