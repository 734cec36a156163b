/*
 * Keeps staff list entries in a SQLite "Staff" table keyed by the staff id as text, supplying the
 * SQL text a SQLiteRepository base class runs. It also adds and maintains signature columns.
 * WriteRecords loads the entries from StaffList.xml and then downloads signatures for them. The
 * parameterless UpdateStaffSignatures compares signature hashes with the table and refreshes only
 * entries that are new or whose hash differs. Each downloaded signature is stored as base64
 * together with its hash.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Xml.Linq;
using Dapper;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Runtime;
using BrataNia.Contracts.DataContracts;
using System.Data.SQLite;

namespace BrataNia.Client.Sync.Repositories
{
    public partial class SQLiteStaffRepository : SQLiteRepository<StaffListEntry, string>, IStaffRepository, IStaffSignatureRepository
    {   
        protected override string TableName => "Staff";

        protected override string CreateStructureQuery => @"CREATE TABLE IF NOT EXISTS Staff (
                StaffId TEXT PRIMARY KEY,
                UserId TEXT,
                Name TEXT,
                Initials TEXT,
                DeleteCode INTEGER,
                Signature TEXT,
                SignatureHash TEXT );";

        /// <summary>
        /// Signature and SignatureHash are left out of the upsert, so re-saving an entry keeps its
        /// stored signature. Dapper binds the @ names to properties of StaffListEntry.
        /// </summary>
        protected override string SaveOrUpdateListEntriesQuery => @"INSERT INTO Staff (StaffId, UserId, Name, Initials, DeleteCode)
              VALUES (@StaffIdAsString, @UserId, @Name, @Initials, @DeleteCode)
              ON CONFLICT(StaffId) DO UPDATE SET
                  UserId = excluded.UserId,
                  Name = excluded.Name,
                  Initials = excluded.Initials,
                  DeleteCode = excluded.DeleteCode;";

        protected override string GetKeysQuery => @"SELECT StaffId FROM Staff;";

        protected override string DeleteListEntriesQuery => @"DELETE FROM Staff WHERE StaffId IN @Keys;";

        /// <summary>
        /// Parameters are bound from StaffSignature properties. An id with no row updates nothing.
        /// </summary>
        private string UpdateStaffsignatureQuery => @"UPDATE Staff SET Signature = @Base64EncodedSignature, SignatureHash = @SignatureHash WHERE StaffId = @StaffIdAsString;";
        
        public SQLiteStaffRepository() : this(null)
        { }

        public SQLiteStaffRepository(IContext context) : base(context)
        { }


        /// <summary>
        /// If the base returns true, this returns true at once without checking columns. Otherwise
        /// it checks for the two signature columns, adds any that are missing, and returns true
        /// only when it changed the table.
        /// </summary>
        protected override bool CreateStructure()
        {
            if(base.CreateStructure())
                return true;

            using (var connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                // The query counts columns with the given name, so any count above zero means the
                // column exists.
                var (sql, parameters) = ColumnCountQuery("Signature");
                var signatureColumnExists = connection.ExecuteScalar<int>(sql, parameters) > 0;

                (sql, parameters) = ColumnCountQuery("SignatureHash");
                var signatureHashColumnExists = connection.ExecuteScalar<int>(sql, parameters) > 0;

                if (signatureColumnExists && signatureHashColumnExists)
                    return false;

                if (!signatureColumnExists)
                    connection.Execute($"ALTER TABLE {TableName} ADD COLUMN Signature TEXT;");

                if (!signatureHashColumnExists)
                    connection.Execute($"ALTER TABLE {TableName} ADD COLUMN SignatureHash;");
            }

            return true;
        }

        protected override void WriteRecords()
        {
            // Without the XML file the table is left as it is.
            var xmlStaffFile = Path.Combine(Context.Storage.StaffFolder, "StaffList.xml");
            if (!File.Exists(xmlStaffFile))
                return;

            var staffList = new StaffList(XElement.Load(xmlStaffFile)).StaffListEntries;
            // Entries are written before the signature updates, because those are UPDATEs that
            // only touch rows already present for each StaffId.
            ReplaceList(staffList);

            // Every entry with a signature hash is downloaded here, whether or not the signature
            // changed.
            UpdateStaffSignatures(staffList);
        }

        public IRepository New()
        {
            return new SQLiteStaffRepository();
        }

        public void UpdateStaffSignature(StaffSignature staffStaffSignature)
        {
            using(var connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                connection.Open();
                // Execute returns the number of rows changed, which is 0 when the staff id is not
                // in the table.
                var result = connection.Execute(UpdateStaffsignatureQuery, staffStaffSignature);
                Log.Info($"{result} {TableName} signature updated.");
            }
        }

        public void UpdateStaffSignatures()
        {
            var xmlStaffFile = Path.Combine(Context.Storage.StaffFolder, "StaffList.xml");
            if (!File.Exists(xmlStaffFile))
                return;

            using (var connection = SQLiteHelper.CreateConnection(ConnectionString))
            {
                // StaffId is stored as text, so below it is parsed back to a Guid before
                // comparing. Rows that do not parse never count as a match.
                var staffInDB = connection.Query(@"SELECT StaffId, SignatureHash FROM Staff;").ToList();

                // An entry is kept when no row has both its id and its hash. Example: the table
                // holds id A with hash h1. A file entry A/h2 is updated, A/h1 is skipped, and a
                // new id B/h3 is updated.
                var staffToUpdate = new StaffList(XElement.Load(xmlStaffFile))
                    .StaffListEntries
                    .Where(s => !staffInDB.Any(e => Guid.TryParse(e.StaffId, out Guid staffId) && staffId == s.StaffId &&
                                                    e.SignatureHash == s.SignatureHash)).ToList();

                UpdateStaffSignatures(staffToUpdate);
            }
        }

        public void UpdateStaffSignatures(List<StaffListEntry> staffListEntries)
        {
            // Entries with an empty hash are skipped, so any signature already stored for them
            // stays in the table.
            var staffWithSignature = staffListEntries.Where(s => !string.IsNullOrEmpty(s.SignatureHash));
            
            foreach(var staff in staffWithSignature)
            {
                var staffStaffSignature = StaffSignature.FromStaffListEntry(staff);
                // A missing FirmId throws outside the try block. This stops the whole loop, and it
                // happens only when at least one entry has a signature hash.
                var firmId = Context.FirmId!=null ? Context.FirmId : throw new Exception("Unable to update staff signatures.");
                try
                {
                    // The download path is "staffsignature/" followed by the entry's Signature
                    // value.
                    var signatureData = new StaffSignatureDownloadTask().DownloadStaffsignature(new FileRequest
                    {
                        FirmGuid = firmId.GetValueOrDefault(),
                        StaffGuid = staffStaffSignature.StaffId,
                        RelativePath = "staffsignature/" + staffStaffSignature.Signature,
                        CanHandleUrls = false
                    });
                    staffStaffSignature.Base64EncodedSignature = Convert.ToBase64String(signatureData);
                    UpdateStaffSignature(staffStaffSignature);
                }
                catch (Exception ex)
                {
                    // A failure for one entry is logged, and the loop continues with the rest.
                    Log.Error($"Error downloading staff signature for update in SQLite db. StaffId = {staff.StaffId}", ex);
                }      
            }
        }

        /// <summary>
        /// notifyNordeDor is ignored, because this repository sends no messages.
        /// </summary>
        public void SaveStaffList(StaffList staffList, bool notifyNordeDor = true)
        {
            ReplaceList(staffList.StaffListEntries);
        }

        public void SaveStaffListEntry(StaffListEntry staffEntry)
        {
            SaveOrUpdateListEntry(staffEntry);
        }
        
    }
}
