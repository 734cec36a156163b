/*
 * Stores matter list entries in a SQLite table named MatterList, keyed by MatterId, on top of the
 * generic SQLiteRepository base. The base creates the table from CreateStructureQuery. The
 * CreateStructure override adds the tax-code and AIMatterStatus columns to tables that lack them,
 * and WriteRecords seeds the table from MatterList.xml in the matter folder when that file exists.
 * Of the matter-list operations, only SaveMatterList, which replaces the whole list, and
 * AddToAllMatterList, which upserts live entries and deletes archived ones, do any work. All the
 * others throw NotSupportedException, and the file-based repository calls only those two.
 */
using MatterStatus = Leap.SyncMessage.Common.Requests.MatterStatus;
namespace BrataNia.Client.Sync.Repositories
{
	using System;
	using System.Collections.Generic;
	using System.Xml.Linq;
	using Dapper;
	using Model;
	using Runtime;
	using System.Data.SQLite;
	using System.IO;
	using BrataNia.Common.Xml;

	public class SQLiteMatterListRepository : SQLiteRepository<MatterListEntry, string>, IMatterListRepository
	{
		protected override string TableName => "MatterList";

		/// <summary>
		/// Holds one row per matter. The three DefaultTaxCode columns are NOT NULL ON CONFLICT
		/// REPLACE DEFAULT '', so SQLite stores a NULL written to them as an empty string instead
		/// of failing the insert.
		/// </summary>
		protected override string CreateStructureQuery =>
			@"CREATE TABLE IF NOT EXISTS MatterList (
                MatterId TEXT PRIMARY KEY,
                Type TEXT,
                State TEXT,
                DeleteCode INTEGER,
                LastUpdate TEXT,
                OtherRefs TEXT,
                FileNumber TEXT,
                Status TEXT,
                Staff TEXT,
                Responsible TEXT,
                ResponsibleAccess INTEGER,
                Acting TEXT,
                ActingAccess INTEGER,
                Assisting TEXT,
                AssistingAccess INTEGER,
                Credit TEXT,
                CreditAccess INTEGER,
                InstructionDate TEXT,
                DescriptionFirst TEXT,
                DescriptionSecond TEXT,
                DescriptionLong TEXT,
                CustomDescription TEXT,
                SubstitutionClient TEXT,
                SubstitutionOtherSide TEXT,
                SubstitutionOtherSideSolicitor TEXT,
                SubstitutionOtherSideInsurer TEXT,
                ACLEnabled INTEGER,
                IsCurrent INTEGER,
                TaxFree INTEGER,
                BillingCategoryId TEXT,
                LABillingMode INTEGER,
                LABillingStage INTEGER,
                LAIsLegalAidMatter INTEGER,
                DefaultTaxCode_IncomeGST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '',
                DefaultTaxCode_ExpenseGST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '',
                DefaultTaxCode_GST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '',
                AIMatterStatus TEXT,
                InstanceGuid TEXT,
                Version INTEGER );";

		/// <summary>
		/// Upserts on MatterId: a new matter is inserted, and an existing one has every other
		/// column overwritten from excluded, the row that was proposed for insert. Dapper binds the
		/// parameters by MatterListEntry property name, and several names differ from the columns.
		/// For example, MatterGuidAsString fills MatterId, MatterStatus fills Status,
		/// DescriptionFirstLong fills DescriptionLong, and the LegalAid properties fill the LA
		/// columns.
		/// </summary>
		protected override string SaveOrUpdateListEntriesQuery => @"INSERT INTO MatterList (MatterId, Type, State, DeleteCode, LastUpdate, OtherRefs, FileNumber, Status, Staff, Responsible, ResponsibleAccess, Acting, ActingAccess, Assisting, AssistingAccess, Credit, CreditAccess, InstructionDate, DescriptionFirst, DescriptionSecond, DescriptionLong, CustomDescription, SubstitutionClient, SubstitutionOtherSide, SubstitutionOtherSideSolicitor, SubstitutionOtherSideInsurer, ACLEnabled, IsCurrent, TaxFree, BillingCategoryId, LABillingMode, LABillingStage, LAIsLegalAidMatter, DefaultTaxCode_IncomeGST, DefaultTaxCode_ExpenseGST, DefaultTaxCode_GST, AIMatterStatus, InstanceGuid, Version)
              VALUES (@MatterGuidAsString, @MatterType, @State, @DeleteCode, @LastUpdate, @OtherRefs, @FileNumber, @MatterStatus, @Staff, @Responsible, @ResponsibleAccess, @Acting, @ActingAccess, @Assisting, @AssistingAccess, @Credit, @CreditAccess, @InstructionDate, @DescriptionFirst, @DescriptionSecond, @DescriptionFirstLong, @CustomDescription, @SubstitutionClient, @SubstitutionOtherSide, @SubstitutionOtherSideSolicitor, @SubstitutionOtherSideInsurer, @AclEnabled, @IsCurrent, @TaxFree, @BillingCategoryId, @LegalAidBillingMode, @LegalAidBillingStage, @LegalAidIsLegalAidMatter, @DefaultTaxCode_IncomeGST, @DefaultTaxCode_ExpenseGST, @DefaultTaxCode_GST, @AIMatterStatus, @InstanceGuid, @Version)
              ON CONFLICT(MatterId) DO UPDATE SET
                  Type = excluded.Type,
                  State = excluded.State,
                  DeleteCode = excluded.DeleteCode,
                  LastUpdate = excluded.LastUpdate,
                  OtherRefs = excluded.OtherRefs,
                  FileNumber = excluded.FileNumber,
                  Status = excluded.Status,
                  Staff = excluded.Staff,
                  Responsible = excluded.Responsible,
                  ResponsibleAccess = excluded.ResponsibleAccess,
                  Acting = excluded.Acting,
                  ActingAccess = excluded.ActingAccess,
                  Assisting = excluded.Assisting,
                  AssistingAccess = excluded.AssistingAccess,
                  Credit = excluded.Credit,
                  CreditAccess = excluded.CreditAccess,
                  InstructionDate = excluded.InstructionDate,
                  DescriptionFirst = excluded.DescriptionFirst,
                  DescriptionSecond = excluded.DescriptionSecond,
                  DescriptionLong = excluded.DescriptionLong,
                  CustomDescription = excluded.CustomDescription,
                  SubstitutionClient = excluded.SubstitutionClient,
                  SubstitutionOtherSide = excluded.SubstitutionOtherSide,
                  SubstitutionOtherSideSolicitor = excluded.SubstitutionOtherSideSolicitor,
                  SubstitutionOtherSideInsurer = excluded.SubstitutionOtherSideInsurer,
                  ACLEnabled = excluded.ACLEnabled,
                  IsCurrent = excluded.IsCurrent,
                  TaxFree = excluded.TaxFree,
                  BillingCategoryId = excluded.BillingCategoryId,
                  LABillingMode = excluded.LABillingMode,
                  LABillingStage = excluded.LABillingStage,
                  LAIsLegalAidMatter = excluded.LAIsLegalAidMatter,
                  DefaultTaxCode_IncomeGST = excluded.DefaultTaxCode_IncomeGST,
                  DefaultTaxCode_ExpenseGST = excluded.DefaultTaxCode_ExpenseGST,
                  DefaultTaxCode_GST = excluded.DefaultTaxCode_GST,
                  AIMatterStatus = excluded.AIMatterStatus,
                  InstanceGuid = excluded.InstanceGuid,
                  Version = excluded.Version;";

		protected override string GetKeysQuery => @"SELECT MatterId FROM MatterList;";

		/// <summary>
		/// Dapper expands the Keys collection into the IN list, so one statement deletes all the
		/// given matter ids.
		/// </summary>
		protected override string DeleteListEntriesQuery => @"DELETE FROM MatterList WHERE MatterId IN @Keys;";

		/// <summary>
		/// Passes a null context on to the base constructor.
		/// </summary>
		public SQLiteMatterListRepository() : this(null) { }
		
		public SQLiteMatterListRepository(IContext context) : base(context) { }

		/// <summary>
		/// Migrates older tables in place. When the base call returns true, the column checks are
		/// skipped and true is returned. Otherwise each of the four columns is counted and any
		/// missing one is added; false is returned only when all four already exist.
		/// </summary>
		protected override bool CreateStructure()
		{
			if (base.CreateStructure())
			{
				return true;
			}

			using (var dbc = SQLiteHelper.CreateConnection(base.ConnectionString))
			{
				// Each query's scalar result is greater than zero when the named column exists.
				var (query, parameters) = ColumnCountQuery("DefaultTaxCode_IncomeGST");
				var hasIncomeCol = dbc.ExecuteScalar<int>(query, parameters) > 0;

				(query, parameters) = ColumnCountQuery("DefaultTaxCode_ExpenseGST");
				var hasExpenseCol = dbc.ExecuteScalar<int>(query, parameters) > 0;

				(query, parameters) = ColumnCountQuery("DefaultTaxCode_GST");
				var hasGstCol = dbc.ExecuteScalar<int>(query, parameters) > 0;

				(query, parameters) = ColumnCountQuery("AIMatterStatus");
				var hasAIMatterStatusCol = dbc.ExecuteScalar<int>(query, parameters) > 0;
				
				if (hasIncomeCol && hasExpenseCol && hasGstCol && hasAIMatterStatusCol)
				{
					return false;
				}

				if (!hasIncomeCol)
				{
					// SQLite accepts ADD COLUMN with NOT NULL only when a non-null default is
					// given, so the empty-string default gives existing rows '' in the new column.
					dbc.Execute($"ALTER TABLE {TableName} ADD COLUMN DefaultTaxCode_IncomeGST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '';");
				}

				if (!hasExpenseCol)
				{
					dbc.Execute($"ALTER TABLE {TableName} ADD COLUMN DefaultTaxCode_ExpenseGST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '';");
				}

				if (!hasGstCol)
				{
					dbc.Execute($"ALTER TABLE {TableName} ADD COLUMN DefaultTaxCode_GST TEXT NOT NULL ON CONFLICT REPLACE DEFAULT '';");
				}

				if (!hasAIMatterStatusCol)
				{
					// This column is nullable, so existing rows get NULL.
					dbc.Execute($"ALTER TABLE {TableName} ADD COLUMN AIMatterStatus TEXT;");
				}
			}

			return true;
		}

		/// <summary>
		/// Seeds the table from the XML matter list in the context's matter folder, handing all its
		/// entries to ReplaceList. When there is no file, nothing is written.
		/// </summary>
		protected override void WriteRecords()
		{
			var filePath = Path.Combine(this.Context.Storage.MatterFolder, "MatterList.xml");

			if (File.Exists(filePath))
			{
				this.ReplaceList(new AllMatterList(XElement.Load(filePath)).MatterListEntries);
			}
		}

		/// <summary>
		/// Returns a fresh instance built with the default constructor.
		/// </summary>
		public IRepository New()
		{
			return new SQLiteMatterListRepository();
		}
		
		/// <summary>
		/// This entry-level write is not supported here and always throws, like the XML-based
		/// update operations below.
		/// </summary>
		public void AddToMatterList(MatterWithCards matterCards)
		{
			throw new NotSupportedException();
		}

		public void SaveMatterListEntry(MatterListEntry entry)
		{
			throw new NotSupportedException();
		}

		public void SaveMatterListEntryAndFireChangeNotification(MatterListEntry entry)
		{
			throw new NotSupportedException();
		}
  
		/// <summary>
		/// Hands every entry of the list, archived or not, to ReplaceList.
		/// </summary>
		public void SaveMatterList(MatterList matterList)
		{
			this.ReplaceList(matterList.MatterListEntries);
		}

		public void MergeMatterList(MatterList matterList)
		{
			throw new NotSupportedException();
		}

		public void UpdateMatterDescription(CardListEntry cardListEntry)
		{
			throw new NotSupportedException();
		}

		public void UpdateMattersStatuses(List<MatterStatus> matterStatusList)
		{
			throw new NotSupportedException();
		}

		public void UpdateMattersAcl(List<MatterAcl> matterAclList)
		{
			throw new NotSupportedException();
		}

		/// <summary>
		/// Splits the batch: archived entries are deleted by key and all others are upserted, with
		/// the upserts run first. For a live entry A and an archived entry B, A is inserted or
		/// updated and B's row is deleted. An archived matter that was never in the table matches
		/// no row in the DELETE.
		/// </summary>
		public void AddToAllMatterList(List<MatterListEntry> matterListEntries)
		{
			var entriesToSave = new List<MatterListEntry>();
			var entriesToDelete = new List<string>();
			
			foreach (var entry in matterListEntries)
			{
				if (entry.GetIsArchived())
				{
					entriesToDelete.Add(entry.GetKey());
				}
				else
				{
					entriesToSave.Add(entry);
				}
			}
                
			this.SaveOrUpdateListEntries(entriesToSave);
			this.DeleteListEntries(entriesToDelete);
		}
	}
}
