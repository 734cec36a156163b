/*
 * Reads the precedent library from SQLite through Dapper: matter types (table MatterType) and
 * precedents and folders (table PrecedentList). It can look up one node, build the chain of its
 * ancestors, list a node's children, list top-level matter types and read one precedent's details.
 * GetFolder decides whether a node is a matter type, and the Type it sets is what GetAncestors and
 * GetFolderChildren branch on. Most queries run on the combined connection from ISqliteService.
 * Version info comes from the content gateway API service instead of SQLite. Every query is timed
 * with one shared Stopwatch field, so each elapsed value logged belongs only to the query just
 * run.
 */
using Dapper;
using ElriZa.Services.Contracts;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Folder = ElriZa.Services.Contracts.Folder;

namespace ElriZa.Services
{
    public class SqlitePrecedentInfoService : IPrecedentInfoService
    {
        /// <summary>
        /// Matches the literal 'MatterType' that the SQL writes into DocumentType/Entity, so a
        /// Folder or PrecedentInfo built from a matter-type row compares equal to this constant.
        /// </summary>
        private const string MATTER_TYPE = "MatterType";
        private readonly ILeapPathService _leapPathService;
        private readonly ISqliteService _sqliteService;
        private readonly IContentGatewayApiService _contentGatewayApiService;
        private readonly ILogger _logger;

        /// <summary>
        /// One Stopwatch for the whole instance; each method resets and restarts it right before
        /// its query, so it keeps no timing across calls.
        /// </summary>
        private readonly System.Diagnostics.Stopwatch svcStopwatch = new System.Diagnostics.Stopwatch();
        /// <summary>
        /// Sets only the gateway service; the public constructor chains here and then sets the
        /// logger and the SQLite services itself.
        /// </summary>
        private SqlitePrecedentInfoService(IContentGatewayApiService contentGatewayApiService)
        {
            _contentGatewayApiService = contentGatewayApiService;
        }

        public SqlitePrecedentInfoService(ILeapPathService leapPathService, ISqliteService sqliteService, IContentGatewayApiService contentGatewayApiService) : this(contentGatewayApiService)
        {
            _logger = LoggerFactory.Create<SqlitePrecedentInfoService>();
            _leapPathService = leapPathService;
            _sqliteService = sqliteService;
        }

        /// <summary>
        /// Looks the id up as a matter type first (filtered by state) and then as a PrecedentList
        /// row, and returns a Folder filled from whichever row is found. If neither query finds a
        /// row, it returns an empty Folder rather than null.
        /// </summary>
        public async Task<Folder> GetFolder(string accessToken, string id, bool includeParentFolders, string state, string matterTypeId = null)
        {
            _logger.AddMethodName("GetFolder").Debug("Starting");
            var folder = new Folder();

            using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
            {
                // A matter type only matches if it has a state alias row for the requested state
                // or for 'All'; DocumentType is the constant 'MatterType', so the folder's Type
                // equals MATTER_TYPE.
                var matterTypeSql = new StringBuilder();
                matterTypeSql.Append("SELECT RecordId, Name, 'MatterType' as DocumentType, ParentId FROM MatterType MT ");
                matterTypeSql.Append("JOIN MatterTypeStateAlias MTA ON MT.RecordId = MTA.MatterTypeId ");
                matterTypeSql.Append("WHERE RecordId = @Id AND (State = @State OR State = 'All') ");

                // The precedent query has no state filter, so any PrecedentList row with this
                // RecordId is found.
                var precedentListSql = "SELECT RecordId, Name, DocumentType, ParentId, Code, Type, MatterTypeId, SortOrder, ShortcutId, Class FROM PrecedentList WHERE RecordId = @Id";

                _logger.AddMethodName("GetFolder").Debug("Query starting");
                svcStopwatch.Reset();
                svcStopwatch.Start();
                dynamic queryResult = await connection.QueryFirstOrDefaultAsync(matterTypeSql.ToString(), new { Id = id, State = state }).ConfigureAwait(false);

                // The precedent query runs only when the id is not a matter type visible in this
                // state, so a matter type hidden by state can still be returned if PrecedentList
                // holds a row with the same id.
                if (queryResult == null)
                    queryResult = await connection.QueryFirstOrDefaultAsync(precedentListSql, new { Id = id }).ConfigureAwait(false);

                svcStopwatch.Stop();
                _logger.AddMethodName("GetFolder").AddElapsedMilliseconds(svcStopwatch.ElapsedMilliseconds).Debug("Query " + ((queryResult != null) ? "succeeded" : "failed") + ".");

                if (queryResult != null)
                {
                    folder.Id = queryResult.RecordId;
                    folder.Name = queryResult.Name;
                    folder.Type = queryResult.DocumentType;
                    folder.ParentId = queryResult.ParentId;
                    // The matter-type query selects no MatterTypeId column; the ?? turns a null
                    // value into an empty string.
                    folder.MatterTypeId = queryResult.MatterTypeId ?? "";

                    // Passes the caller's matterTypeId on, which makes GetAncestors use the
                    // shortcut-aware query for non-matter-type folders.
                    if (includeParentFolders)
                        folder.ParentFolders = await GetAncestors(folder, matterTypeId);
                }
            }

            return folder;
        }

        /// <summary>
        /// Returns the chain from the root down to currentfolder, with currentfolder itself as the
        /// last item. The SQL depends on the node kind: a matter type climbs MatterType by
        /// ParentId, while a folder climbs PrecedentList and then continues into the matter types
        /// that own it.
        /// </summary>
        private async Task<List<Folder>> GetAncestors(Folder currentfolder, string matterTypeId = null)
        {
            _logger.AddMethodName("GetAncestors").Debug("Starting");
            List<Folder> folders = new List<Folder>();

            using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
            {
                var sql = new StringBuilder();

                // content.MatterType names the MatterType table in the database attached to this
                // connection under the schema name content.
                if (currentfolder.Type == MATTER_TYPE)
                {
                    // Row iter 0 is the starting matter type, and each recursive step adds its
                    // parent with iter one higher, so the root has the largest iter.
                    sql.Append("WITH RECURSIVE MTP AS (");
                    sql.Append("   SELECT 0 'iter', RecordId, ParentId, Name FROM content.MatterType WHERE RecordId = @Id");
                    sql.Append("    UNION ");
                    sql.Append("    SELECT iter + 1, MT.RecordId, MT.ParentId, MT.Name FROM content.MatterType MT JOIN MTP ON MT.RecordId = MTP.ParentId");
                    sql.Append("    )");
                    sql.Append("   SELECT ROW_NUMBER() OVER(ORDER BY iter DESC) 'Level', 'MatterType' Entity, RecordId, Name, ParentId FROM MTP ORDER BY iter DESC");
                }
                else
                {
                    // The plain variant follows ParentId only and stops once a row's ParentId is
                    // the empty string.
                    if (string.IsNullOrWhiteSpace(matterTypeId))
                    {
                        sql.Append("WITH RECURSIVE ");
                        sql.Append("PLP AS (");
                        sql.Append("   SELECT 0 'iter', 'Folder' Entity, RecordId, ParentId, MatterTypeId, Name FROM PrecedentList WHERE RecordId = @Id");
                        sql.Append("    UNION ");
                        sql.Append("    SELECT iter + 1, 'Folder' Entity, PL.RecordId, PL.ParentId, PL.MatterTypeId, PL.Name FROM PrecedentList PL JOIN PLP ON PL.RecordId = PLP.ParentId AND PLP.ParentId <> '' ");
                        sql.Append("    ),");
                        // MTP starts with every folder row from PLP, then adds matter types.
                        // Folder rows (MatterTypeId not '0') join to their own matter type, and
                        // matter-type rows, which carry '0' as MatterTypeId, join to their parent
                        // matter type, so the walk keeps climbing the matter-type tree.
                        sql.Append("MTP AS (");
                        sql.Append("    SELECT* FROM PLP ");
                        sql.Append("    UNION");
                        sql.Append("    SELECT iter +1, 'MatterType' Entity, MT.RecordId, MT.ParentId, '0' 'MatterTypeId', MT.Name FROM content.MatterType MT JOIN MTP");
                        sql.Append("    ON MT.RecordId = MTP.MatterTypeId AND MTP.MatterTypeId <> '0'");
                        sql.Append("    OR MT.RecordId = MTP.ParentId AND MTP.MatterTypeId = '0'");
                        sql.Append("    )");
                    }
                    else
                    {
                        // This variant also carries ShortcutId and keeps only folder rows whose
                        // MatterTypeId equals the requested one or is empty.
                        sql.Append("WITH RECURSIVE PLP AS ( ");
                        sql.Append("    SELECT 0 'iter', 'Folder' Entity, RecordId, ParentId, MatterTypeId, Name, ShortcutId ");
                        sql.Append("    FROM PrecedentList ");
                        sql.Append("   WHERE RecordId = @Id ");
                        sql.Append("    UNION ");
                        sql.Append("    SELECT iter + 1, 'Folder' Entity, PL.RecordId, PL.ParentId, PL.MatterTypeId, PL.Name, PL.ShortcutId ");
                        sql.Append("    FROM PrecedentList PL ");
                        sql.Append("    JOIN PLP ");
                        // A parent is found either by its RecordId or by a row whose ShortcutId
                        // equals the child's ParentId; both paths obey the same matter-type
                        // filter.
                        sql.Append("   ON (PL.RecordId = PLP.ParentId AND PLP.ParentId <> ''  AND (PL.MatterTypeId = @MatterTypeId OR PL.MatterTypeId='')) ");
                        sql.Append("   OR (PL.ShortcutId = PLP.ParentId AND PLP.ParentId <>''  AND (PL.MatterTypeId = @MatterTypeId OR PL.MatterTypeId=''))");
                        sql.Append("    ),");
                        sql.Append("MTP AS (");
                        sql.Append("    SELECT* FROM PLP ");
                        sql.Append("    UNION ");
                        // The '' ShortcutId column keeps this branch's column count equal to
                        // PLP's, which the UNION requires.
                        sql.Append("    SELECT iter +1, 'MatterType' Entity, MT.RecordId, MT.ParentId, '0' 'MatterTypeId', MT.Name, '' 'ShortcutId' ");
                        sql.Append("    FROM content.MatterType MT ");
                        sql.Append("    JOIN MTP ");
                        sql.Append("    ON MT.RecordId = MTP.MatterTypeId AND MTP.MatterTypeId <> '0' ");
                        sql.Append("    OR MT.RecordId = MTP.ParentId AND MTP.MatterTypeId = '0'");
                        sql.Append("    )");
                    }

                    // Sorting by iter DESC puts the root first: for root R (iter 2), folder P
                    // (iter 1) and start F (iter 0), the rows come back R, P, F with Level 1, 2,
                    // 3.
                    sql.Append("    SELECT ROW_NUMBER() OVER(ORDER BY iter DESC) 'Level', Entity, RecordId, Name, ParentId FROM MTP ORDER BY iter DESC");
                }

                _logger.AddMethodName("GetAncestors").Debug("Query starting");
                svcStopwatch.Reset();
                svcStopwatch.Start();
                var result = await connection.QueryAsync(sql.ToString(), new { Id = currentfolder.Id, MatterTypeId = matterTypeId }).ConfigureAwait(false);
                svcStopwatch.Stop();
                _logger.AddMethodName("GetAncestors").AddElapsedMilliseconds(svcStopwatch.ElapsedMilliseconds).Debug("Query " + ((result != null) ? "succeeded" : "failed") + ".");

                if (result != null)
                {
                    // Keeps the folder built on the previous pass, which is the next one up the
                    // chain, because the rows arrive root first.
                    Folder ancestorFolder = null;
                    foreach (dynamic item in result)
                    {
                        Folder folderData = new Folder();
                        folderData.Id = item.RecordId;
                        folderData.Name = item.Name;
                        folderData.Type = item.Entity;
                        folderData.ParentId = item.ParentId;

                        // Each folder copies its parent's ParentFolders and then appends the
                        // parent: R gets [], P gets [R], F gets [R, P]. Its ParentId is replaced
                        // by the parent's Id from this chain, not the raw column. This relies on a
                        // new Folder already having a ParentFolders list.
                        if (ancestorFolder != null)
                        {
                            if (ancestorFolder.ParentFolders.Count > 0)
                                folderData.ParentFolders.AddRange(ancestorFolder.ParentFolders);

                            folderData.ParentFolders.Add(ancestorFolder);
                            folderData.ParentId = ancestorFolder.Id;
                        }

                        ancestorFolder = folderData;

                        // The returned list includes the starting folder (the iter 0 row) as its
                        // last item, so GetFolder's ParentFolders ends with the folder itself.
                        folders.Add(folderData);
                    }
                }
            }

            return folders;
        }
        /// <summary>
        /// Fetches version info from the content gateway API with the caller's token and converts
        /// it to this service's type; nothing is read from SQLite.
        /// </summary>
        public async Task<PrecedentVersionInfo> GetPrecedentVersionInfo(string accessToken, string precedentId, string versionId)
        {
            var cgPrecedentVersionInfo=await _contentGatewayApiService.GetPrecedentVersionInfo(accessToken, precedentId, versionId);
            return ToPrecedentVersionInfo(cgPrecedentVersionInfo);

        }

        /// <summary>
        /// A null gateway result stays null; otherwise only PrecedentId, Id and Type are copied.
        /// </summary>
        private PrecedentVersionInfo ToPrecedentVersionInfo(ContentGatewayPrecedentVersionInfo cgPrecedentVersionInfo)
        {
            if (cgPrecedentVersionInfo == null)
            {
                return null;
            }

            return new PrecedentVersionInfo
            {
                PrecedentId = cgPrecedentVersionInfo.PrecedentId,
                Id= cgPrecedentVersionInfo.Id,
                Type= cgPrecedentVersionInfo.Type

            };
        }

        /// <summary>
        /// Reads one PrecedentList row by RecordId; if there is none, it returns an empty
        /// PrecedentInfo rather than null.
        /// </summary>
        public async Task<PrecedentInfo> GetPrecedentInfo(string accessToken, string id)
        {
            _logger.AddMethodName("GetPrecedentInfo").Debug("Starting");

            var precedentInfo = new PrecedentInfo();

            using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
            {
                _logger.AddMethodName("GetPrecedentInfo").Debug("Query starting");
                svcStopwatch.Reset();
                svcStopwatch.Start();
                dynamic queryResult = await connection.QueryFirstOrDefaultAsync("select RecordId, Name, DocumentType, ParentId,  Code, Type, MatterTypeId,SortOrder, ShortcutId,Class FROM PrecedentList WHERE RecordId = @Id", new { Id = id }).ConfigureAwait(false);
                svcStopwatch.Stop();
                _logger.AddMethodName("GetPrecedentInfo").AddElapsedMilliseconds(svcStopwatch.ElapsedMilliseconds).Debug("Query " + ((queryResult != null) ? "succeeded" : "failed") + ".");

                if (queryResult != null)
                {
                    precedentInfo.PrecedentId = queryResult.RecordId;
                    precedentInfo.Name = queryResult.Name;
                    precedentInfo.Type = queryResult.DocumentType;
                    precedentInfo.ParentId = queryResult.ParentId;
                    precedentInfo.Code = queryResult.Code;
                    precedentInfo.PrecedentType = queryResult.Type;
                    precedentInfo.MatterTypeId = queryResult.MatterTypeId;
                    precedentInfo.LatestDocVersion = "";
                    // The explicit cast on the dynamic value turns the number SQLite returns into
                    // an int; LatestDocVersion above is always set to the empty string here.
                    precedentInfo.SortOrder = (int)queryResult.SortOrder;
                    // A precedent counts as a shortcut when ShortcutId holds any non-blank text.
                    precedentInfo.IsShortcut = string.IsNullOrWhiteSpace(queryResult.ShortcutId) ? false : true;
                    precedentInfo.Class = queryResult.Class;
                }
            }

            return precedentInfo;
        }

        /// <summary>
        /// Lists the matter types with no parent that have a state alias for the given state or
        /// 'All'. Each is returned as a PrecedentInfo whose Type is MATTER_TYPE.
        /// </summary>
        public async Task<PrecedentInfo[]> GetTopLevelMatterTypes(string accessToken, string state)
        {
            _logger.AddMethodName("GetTopLevelMatterTypes").Debug("Starting");

            var leapDbPath = _sqliteService.LeapDbConnectionString;
            var matterTypes = new List<PrecedentInfo>();

            // Opens its own connection on the Leap database string alone, so the unqualified
            // MatterType tables here are read from that database only.
            using (var connection = new SQLiteConnection(leapDbPath))
            {
                var sql = new StringBuilder();
                sql.Append("SELECT RecordId, Name from MatterType MT ");
                sql.Append("JOIN MatterTypeStateAlias MTA ON MT.RecordId = MTA.MatterTypeId   ");
                sql.Append("WHERE ParentId is NULL and (State = @State OR State = 'All') ");

                _logger.AddMethodName("GetTopLevelMatterTypes").Debug("Query starting");
                svcStopwatch.Reset();
                svcStopwatch.Start();
                var queryResult = await connection.QueryAsync(sql.ToString(), new { State = state }).ConfigureAwait(false);
                svcStopwatch.Stop();
                _logger.AddMethodName("GetTopLevelMatterTypes").AddElapsedMilliseconds(svcStopwatch.ElapsedMilliseconds).Debug("Query " + ((queryResult != null) ? "succeeded" : "failed") + ".");

                if (queryResult != null)
                {
                    foreach (dynamic item in queryResult)
                    {
                        var folderData = new PrecedentInfo();
                        folderData.PrecedentId = item.RecordId;
                        folderData.Name = item.Name;
                        folderData.Type = MATTER_TYPE;

                        matterTypes.Add(folderData);
                    }
                }
            }

            return matterTypes.ToArray();
        }

        /// <summary>
        /// Builds one statement with three parts. A Target CTE resolves the folder to the id whose
        /// children are wanted. An inner SELECT lists those children, with a matter-type shape or a
        /// PrecedentList shape. An outer filter drops shortcut rows whose target is absent from
        /// PrecedentList.
        /// </summary>
        public async Task<PrecedentInfo[]> GetFolderChildren(string accessToken, Folder folder, string state, bool clausePrecedentOnly)
        {
            _logger.AddMethodName("GetFolderChildren").Debug("Starting");

            var precedents = new List<PrecedentInfo>();

            using (var connection = _sqliteService.ConnectToUserAndLeapDatabases())
            {
                var sql = new StringBuilder();
                var tempSql = @"SELECT * FROM (
                                WITH Target (Id) AS (";
                sql.Append(tempSql);

                // An empty folder Id means the library root: Target holds one NULL row, and the
                // child queries below then join on IS NULL instead of on Target.Id.
                if (folder.Id == "")
                {
                    sql.Append("    VALUES(NULL)");
                }
                else
                {
                    // For a matter type, the CTE follows ShortcutId from row to row and keeps the
                    // row whose ShortcutId is NULL, so a shortcut resolves to the matter type it
                    // points at.
                    if (folder.Type == MATTER_TYPE)
                    {
                        tempSql = @"WITH RECURSIVE
                                    CTE AS ( 
                                        SELECT RecordId, ShortcutId FROM content.MatterType ";
                        sql.Append(tempSql);
                        sql.Append("   WHERE RecordId = @FolderId ");
                        tempSql = @"        UNION 
                                        SELECT MT.RecordId, MT.ShortcutId FROM content.MatterType MT JOIN CTE ON MT.RecordId = CTE.ShortcutId 
                                        ) 
                                    SELECT RecordId FROM CTE WHERE ShortcutId IS NULL ";
                        sql.Append(tempSql);
                    }
                    else
                    {
                        // For a folder, the chain moves on while ShortcutId is non-empty, matching
                        // the next row by RecordId or MaskedPrecedentId, and stops at the row with
                        // an empty ShortcutId.
                        tempSql = @"WITH RECURSIVE 
                                    CTE AS ( 
                                        SELECT RecordId, MaskedPrecedentId, ShortcutId FROM PrecedentList";
                        sql.Append(tempSql);
                        sql.Append("   WHERE RecordId = @FolderId ");
                        tempSql = @"        UNION 
                                        SELECT PL.RecordId, PL.MaskedPrecedentId, PL.ShortcutId FROM PrecedentList PL JOIN CTE ON PL.MaskedPrecedentId = CTE.ShortcutId OR PL.RecordId = CTE.ShortcutId Where CTE.ShortcutId <> '' 
                                         ) 
                                    SELECT RecordId FROM CTE WHERE ShortcutId = '' ";
                        sql.Append(tempSql);
                    }
                }
                sql.Append(") ");

                // Child matter types are listed under a matter type, and PrecedentList rows under
                // any other folder type.
                if (folder.Type == MATTER_TYPE)
                {
                    // The matter-type shape uses Alias when one exists and puts SortByType at -2,
                    // so these rows sort before folders (-1) and documents (0).
                    tempSql = @"SELECT 
                    RecordId, 
	                COALESCE(ParentId, '') ParentId, 
	                COALESCE(ParentId, '') 'ParentMatterTypeId',
	                CASE WHEN Alias IS NULL THEN Name ELSE Alias END Name, 
	                'MatterType' Entity,
	                -2 SortByType,
	                0 SortOrder,
	                Application,
	                State,
	                0 DeleteCode,
	                'MatterType' DocumentType,
	                '' Code,
	                '' FormNumber,
	                COALESCE(ShortcutId, '') ShortcutId,
	                '' Notification,
	                'Standard' PrecedentType,
	                '' BaseId,
	                '' Class
	                FROM content.MatterType MT
	                JOIN content.MatterTypeStateAlias ON RecordId = MatterTypeId ";
                    sql.Append(tempSql);

                    // With the root's NULL target the join adds no condition, so every matter type
                    // whose ParentId is NULL is a child.
                    if (folder.Id == "")
                        sql.Append("JOIN Target ON ParentId IS NULL ");
                    else
                        sql.Append("JOIN Target ON ParentId = Target.Id ");

                    sql.Append(" WHERE(State = @State OR State = 'All') AND  DeleteCode = 0 ");

                    if (clausePrecedentOnly)
                    {
                        sql.Append(" AND (Class='Clause' OR DocumentType='Folder' OR DocumentType='MatterType') ");
                    }

                    // Unless the folder Id is "0", precedents attached directly to the matter type
                    // (PrecedentList.MatterTypeId equal to the target) are appended with UNION
                    // ALL.
                    if (folder.Id != "0")
                    {
                        tempSql = @"    UNION ALL
		
		                        SELECT 
		                        RecordId, 
		                        COALESCE(ParentId, '') ParentId, 
		                        COALESCE(MatterTypeId, '') 'ParentMatterTypeId', 
		                        Name, 
		                        'Precedent' Entity,
		                        CASE DocumentType WHEN 'Folder' THEN -1 ELSE 0 END SortByType,
		                        SortOrder,
		                        -1 Application,
		                        '' State,
		                        DeleteCode,
		                        DocumentType,
		                        Code,
		                        FormNumber,
		                        ShortcutId,
		                        Notification,
		                        Type PrecedentType,
		                        BaseId,
		                        Class
		                        FROM PrecedentList PL ";
                        sql.Append(tempSql);

                        if (folder.Id == "")
                            sql.Append("JOIN Target ON PL.MatterTypeId IS NULL ");
                        else
                            sql.Append(" JOIN Target ON PL.MatterTypeId = Target.Id ");

                        sql.Append(" WHERE DeleteCode = 0");

                        if (clausePrecedentOnly)
                        {
                            sql.Append(" AND (Class='Clause' OR DocumentType='Folder' OR DocumentType='MatterType') ");
                        }
                    }

                    // This ORDER BY covers the whole compound: matter types, then folders, then
                    // documents, each ordered by SortOrder and then Name.
                    sql.Append(" ORDER BY SortByType, SortOrder, Name");
                }
                else
                {
                    // Children of a precedent folder are the PrecedentList rows whose ParentId is
                    // the resolved target id.
                    tempSql = @"SELECT
	                    RecordId, 
	                    COALESCE(ParentId, '') ParentId, 
	                    COALESCE(MatterTypeId, '') 'ParentMatterTypeId',
	                    Name, 
	                    'PLE_Precedent' Entity,
	                    CASE DocumentType WHEN 'Folder' THEN -1 ELSE 0 END SortByType,
	                    SortOrder,
	                    -1 Application,
	                    '' State,
	                    DeleteCode,
	                    DocumentType,
	                    Code,
	                    FormNumber,	
	                    ShortcutId,
	                    Notification,
	                    Type PrecedentType,
	                    BaseId,
	                    Class
	                    FROM PrecedentList PL ";
                    sql.Append(tempSql);

                    if (folder.Id == "")
                        sql.Append("JOIN Target ON ParentId IS NULL ");
                    else
                        sql.Append("JOIN Target ON ParentId = Target.Id ");

                    sql.Append("WHERE DeleteCode = 0 ");

                    if (clausePrecedentOnly)
                    {
                        sql.Append(" AND (Class='Clause' OR DocumentType='Folder' OR DocumentType='MatterType') ");
                    }

                    sql.Append("ORDER BY SortByType, SortOrder, Name ");
                }               

                // Rows with an empty ShortcutId always pass. A row with a ShortcutId passes only
                // if some PrecedentList row has that RecordId or MaskedPrecedentId, and this test
                // looks in PrecedentList even for matter-type rows.
                tempSql=@") AS tmp
	                WHERE
		                CASE
			                WHEN ShortcutId <> '' THEN (EXISTS (SELECT * FROM PrecedentList PL2
				                WHERE  PL2.RecordId = tmp.ShortcutId OR PL2.MaskedPrecedentId = tmp.ShortcutId))
			                ELSE
				                1
		                END";
                sql.Append(tempSql);

                _logger.AddMethodName("GetFolderChildren").ForContext("folderId", folder.Id).ForContext("folderType", folder.Type).ForContext("state", state).ForContext("clausePrecedentOnly", clausePrecedentOnly).Debug("Query starting");
                svcStopwatch.Reset();
                svcStopwatch.Start();
                var queryResult = await connection.QueryAsync(sql.ToString(), new { FolderId = folder.Id, State = state }).ConfigureAwait(false);
                svcStopwatch.Stop();
                // queryResult?.Count() walks the results once, to log how many rows were returned.
                _logger.AddMethodName("GetFolderChildren").AddElapsedMilliseconds(svcStopwatch.ElapsedMilliseconds).ForContext("numberOfResults", queryResult?.Count(), true).Debug("Query " + ((queryResult != null) ? "succeeded" : "failed") + ".");

                if (queryResult != null)
                {
                    foreach (dynamic item in queryResult)
                    {
                        var precedent = new PrecedentInfo();
                        // A shortcut is reported under the id it points to (ShortcutId), not its
                        // own RecordId, and IsShortcut below records that it was one.
                        precedent.PrecedentId = (!string.IsNullOrWhiteSpace(item.ShortcutId) ? item.ShortcutId : item.RecordId);
                        precedent.Name = item.Name;
                        precedent.Type = item.DocumentType;
                        precedent.PrecedentType = item.PrecedentType;
                        precedent.IsShortcut = string.IsNullOrWhiteSpace(item.ShortcutId) ? false : true;
                        precedent.Class = item.Class;
                        // Convert.ToInt32 takes whatever numeric type the SortOrder column comes
                        // back as.
                        precedent.SortOrder = Convert.ToInt32(item.SortOrder);
                        precedent.ParentId = item.ParentId;
                        // For matter-type rows ParentMatterTypeId is the parent matter type's id,
                        // and for precedent rows it is PrecedentList.MatterTypeId; either is an
                        // empty string when NULL.
                        precedent.MatterTypeId = item.ParentMatterTypeId;
                        precedent.Code = item.Code;
                        precedents.Add(precedent);
                    }
                }
            }

            return precedents.ToArray();
        }
    }
}
