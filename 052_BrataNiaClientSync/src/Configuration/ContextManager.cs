/*
 * Holds one shared IContext for the process, built lazily under a lock, and makes sure the user's
 * SQLite database exists and is current whenever a context is created or assigned.
 */
using System.Collections.Generic;
using System.Linq;
using BrataNia.Client.Sync.Repositories;
using System.IO;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Runtime;
using RenteFen.Client.Common.Session;

namespace BrataNia.Client.Sync.Configuration
{
public class ContextManager
{
    private static readonly object syncRoot = new object();
    private static IContext _currentContext;

    public static IContext CurrentContext
    {
        get
        {
            lock (syncRoot)
            {
                if (_currentContext == null)
                {
                    _currentContext = new MyContext(new WindowsRegistryFile(),
                        new SessionTracker(RegistryHelper.ReadClientDataPath()),
                        ObjectBuilderFactory.Instance().GetBuilder().Get<RenteFen.Client.Common.AuthClient.IAuthClient>()
                    );
                    // Runs inside the lock, so other threads wait until the databases are prepared
                    // before they receive the context.
                    EnsureDatabases(_currentContext);
                }

                return _currentContext;
            }
        }
        set
        {
            lock (syncRoot)
            {
                _currentContext = value;
                EnsureDatabases(_currentContext);
            }
        }
    }

    private static void EnsureDatabases(IContext context)
    {
        // Without a saved login there is no per-user data path, so database setup waits until a
        // context with a login is set.
        if (context.LastLogin == null)
        {
            return;
        }

        var repository = new ContentDatabaseRepository(null, null, context);
        repository.EnsureLeapDatabase();

        // Short-circuit: a freshly created empty database always gets the tune-ups and
        // RequireUpdate is not consulted.
        if (EnsureUserDatabase(context.Storage.UserDatabasePath) || SQLiteHelper.RequireUpdate(context))
        {
            RunTuneups(context);
        }
    }

    private static bool EnsureUserDatabase(string path)
    {
        if (File.Exists(path))
        {
            return false;
        }
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        // Creates the directory chain and an empty file, closing the handle at once; returns true
        // only when the file had to be created.
        File.Create(path).Close();
        return true;
    }

    private static void RunTuneups(IContext context)
    {
        List<ISQLiteRepository> repositories = new List<ISQLiteRepository>
        {
            new SQLiteCustomPrecedentRepository(context),
            new SQLiteLocalPrecedentChangeRepository(context),
            new SQLiteStaffRepository(context),
            new SQLitePersonRepository(context),
            new SQLiteCardRepository(context),
            new SQLiteCardPersonRepository(context),
            new SQLiteMatterListRepository(context),
            new SQLiteMatterCardRepository(context),
            new SQLiteMatterAccessControlRepository(context)
        };

        // Each repository processes in list order.
        foreach (var repository in repositories)
        {
            repository.Process();
        }

        // After the per-table steps, the table update pass receives every table name, and the
        // database version is stamped last, only once all steps have returned.
        new SQLiteTableUpdateRepository(context, repositories.Select(r => r.GetTableName()).ToList()).Process();
        SQLiteHelper.SetUserDatabaseVersion(context);
    }
}
}
