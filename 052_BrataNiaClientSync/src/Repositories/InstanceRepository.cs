/*
 * Deletes a local instance's data. It finds a user-data root two directory levels above the last
 * login's UserDataPath, deletes the folder User/<instanceId> below it, and then removes the
 * instance from UserList.xml there. Failures are logged as warnings and not thrown, so a delete
 * can stop partway without the caller knowing.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Common.Xml;
using RenteFen.Client.Common.Errors;

namespace BrataNia.Client.Sync.Repositories
{
    public class InstanceRepository : IInstanceRepository
    {
        private readonly ILog _log = LogManager.GetLogger(nameof(InstanceRepository));

        public void DeleteInstance(Guid instanceId)
        {
            try
            {
                _log.Info($"Delete instance {instanceId}");

                // If the root cannot be found, neither the folder nor the user list is touched,
                // and the failure is only logged.
                var elvoBexUserData = GetElvoBexUserDataFolder();
                DeleteDirectory(new DirectoryInfo(Path.Combine(elvoBexUserData, "User", instanceId.ToString())));
                DeleteInstanceFromUserList(Path.Combine(elvoBexUserData, "UserList.xml"), instanceId);
            }
            catch (Exception ex)
            {
                _log.Warn($"Can not delete instance {instanceId}", ex);
            }
        }

        /// <summary>
        /// Example: UserDataPath C:\Data\User\abc gives Parent C:\Data\User, whose Parent is
        /// C:\Data. Throws UserDataNotFoundException when the path is blank or has fewer than two
        /// parent levels.
        /// </summary>
        private static string GetElvoBexUserDataFolder()
        {
            if (string.IsNullOrWhiteSpace(ContextManager.CurrentContext.LastLogin?.UserDataPath))
            {
                throw new UserDataNotFoundException("Can not find user data path");
            }

            var elvoBexUserData = new DirectoryInfo(ContextManager.CurrentContext.LastLogin.UserDataPath).Parent?.Parent?.FullName;

            if (string.IsNullOrWhiteSpace(elvoBexUserData))
            {
                throw new UserDataNotFoundException("Can not find leap cloud user data folder");
            }

            return elvoBexUserData;
        }

        /// <summary>
        /// Deletes files one by one, then recurses into subfolders, then deletes the folder itself.
        /// A file that fails is logged and skipped. The folder then stays non-empty, so the
        /// non-recursive Delete throws, and that failure is also only logged. A missing folder is
        /// logged at debug level.
        /// </summary>
        private void DeleteDirectory(DirectoryInfo directory)
        {
            try
            {
                if (!directory.Exists)
                {
                    _log.Debug("Can not find directory " + directory.FullName);
                    return;
                }

                foreach (var file in directory.GetFiles())
                {
                    try
                    {
                        file.Delete();
                    }
                    catch (Exception ex)
                    {
                        _log.Warn("Can not delete file " + file.FullName, ex);
                    }
                }

                foreach (var subDirectory in directory.GetDirectories())
                {
                    DeleteDirectory(subDirectory);
                }

                directory.Delete();
            }
            catch (Exception ex)
            {
                _log.Warn("Can not delete directory " + directory.FullName, ex);
            }
        }

        /// <summary>
        /// Removes every User element whose InstanceGUID equals the id; when none match, the file
        /// is not rewritten. If LastInstanceGUID also matches, the last-login elements are emptied
        /// with RemoveAll, which clears their content and attributes but keeps the elements.
        /// </summary>
        private void DeleteInstanceFromUserList(string path, Guid instanceId)
        {
            try
            {
                if (!File.Exists(path))
                {
                    _log.Debug("Can not find user list " + path);
                    return;
                }

                var root = XmlFile.ExclusiveRead(path);
                var matchedUsers = XmlHelper.FindMany(root, "User")
                    .Where(u => XmlHelper.GetOptional<Guid?>(u, "InstanceGUID") == instanceId)
                    .ToList();
                if (!matchedUsers.Any())
                {
                    return;
                }

                foreach (var matchedUser in matchedUsers)
                {
                    matchedUser.Remove();
                }

                if (XmlHelper.GetOptional<Guid?>(root, "LastInstanceGUID") == instanceId)
                {
                    root.Find("LastInstanceGUID")?.RemoveAll();
                    root.Find("LastUserId")?.RemoveAll();
                    root.Find("RememberLogon")?.RemoveAll();
                    root.Find("LastLogoutDate")?.RemoveAll();
                }

                XmlFile.ExclusiveSave(root, path);
            }
            catch (Exception ex)
            {
                _log.Warn($"Can not delete instance {instanceId} from user list {path}", ex);
            }
        }
    }
}
