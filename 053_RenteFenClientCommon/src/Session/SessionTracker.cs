/*
 * Persists the last logon session and its authentication state as two files in one base directory:
 * last.dat, plain XML carrying a salted hash, and last.auth, encrypted XML. GetSession reads and
 * validates last.dat and then attaches the auth state from last.auth. It returns null when
 * last.dat is missing, malformed or fails its hash, and returns a session without auth when
 * last.auth cannot be read. SaveSession and SaveAuthInfo write the two files independently, so
 * either can exist without the other. FlagSessionForAuth reads, edits and rewrites the session.
 */
using System;
using System.IO;
using System.Security;
using System.Xml;
using System.Xml.Linq;
using log4net;
using RenteFen.Client.Common.Models;
using RenteFen.Client.Common.Utils;
using BrataNia.Common.Utils;
using BrataNia.Common.Xml;
using AuthInfo = RenteFen.Client.Common.Models.AuthInfo;
using XmlHelper = BrataNia.Common.Xml.XmlHelper;

namespace RenteFen.Client.Common.Session
{
    public class SessionTracker : ISessionTracker
    {
        private readonly string _lastLoginFile;
        private readonly string _lastAuthFile;
        /// <summary>
        /// Static, so each new SessionTracker reassigns the logger that every instance shares.
        /// </summary>
        private static ILog _log;

        public SessionTracker(string baseDirectory)
        {
            _log = LogManager.GetLogger(nameof(SessionTracker));
            if (baseDirectory == null)
            {
                _log.Warn($"baseDirectory is null; defaulting to {AppDomain.CurrentDomain.BaseDirectory}");
                baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            }
            // Both file names are fixed, so trackers created with the same directory share one
            // session.
            _lastLoginFile = Path.Combine(baseDirectory, "last.dat");
            _lastAuthFile = Path.Combine(baseDirectory, "last.auth");
        }


        public LogOnSessionWithAuthInfo GetSession()
        {
            if (!File.Exists(_lastLoginFile)) return null;
            try
            {
                var xml = XmlFile.ExclusiveRead(_lastLoginFile);
                // Validate throws SecurityException when the Hash element is missing or does not
                // match, unless the ValidateHash app setting is false.
                xml.Validate();
                var lastLogon = new LogOnSessionWithAuthInfo
                {
                    FirmId = XmlHelper.Get<Guid>(xml, "FirmId"),
                    InstanceId = XmlHelper.Get<Guid>(xml, "InstanceGuid"),
                    UserId = XmlHelper.Get<Guid>(xml, "UserId"),
                    UserDataPath = XmlHelper.Get<string>(xml, "DataPath"),
                    NeedAuth = XmlHelper.GetOptional<DateTime?>(xml, "NeedAuth"),
                    Pname = XmlHelper.GetOptional<string>(xml, "Pname"),
                    Pid = XmlHelper.GetOptional<string>(xml, "Pid"),
                    AuthInfo = GetAuthInfo(),
                };
                return lastLogon;
            }
            catch (XmlException exception)
            {
                // An XmlException from a zero-length last.dat is logged only as a warning, while
                // other malformed content is logged as an error; both cases return no session.
                var fileInfo = new FileInfo(_lastLoginFile);
                if (fileInfo.Length == 0)
                {
                    _log.Warn("emtpy last.dat file.");
                }
                else
                {
                    _log.Error(exception);
                }
                return null;
            }
            catch (SecurityException exception)
            {
                //if XML hash code validation fails, SecurityException throws.
                LogManager.GetLogger(nameof(SessionTracker)).Error(exception);
                return null;
            }
        }
      
        public void SaveSession(LogOnSession lastLogin)
        {
            // AuthInfo is never written here, even when a LogOnSessionWithAuthInfo is passed; it
            // lives only in last.auth.
            var xml = new XElement("LastLogin",
                                   new XElement("FirmId", lastLogin.FirmId),
                                   new XElement("InstanceGuid", lastLogin.InstanceId),
                                   new XElement("UserId", lastLogin.UserId),
                                   new XElement("DataPath", lastLogin.UserDataPath));
            if (lastLogin.NeedAuth != null)
                xml.AddOrUpdate("NeedAuth", lastLogin.NeedAuth);
            if (!string.IsNullOrEmpty(lastLogin.Pname))
                xml.AddOrUpdate("Pname", lastLogin.Pname);
            if (!string.IsNullOrEmpty(lastLogin.Pid))
                xml.AddOrUpdate("Pid", lastLogin.Pid);
            // The hash is added last so it covers every element written above; Validate in
            // GetSession recomputes it over the same content with the Hash element removed.
            xml.AddOrUpdateHashCode();
            xml.ExclusiveSave(_lastLoginFile);
        }

        public void SaveAuthInfo(AuthInfo authInfo)
        {
            var xml = new XElement("LastAuth", 
                                   new XElement("UserId", authInfo.UserId), 
                                   new XElement("Token", authInfo.Token),
                                   new XElement("RefreshToken", authInfo.RefreshToken),
                                   new XElement("AuthCodeVerifier", authInfo.AuthCodeVerifier),                                   
                                   new XElement("ExpiresAt", authInfo.ExpiresAt));
            xml.ExclusiveEncryptAndSave(_lastAuthFile);
        }

        private AuthInfo GetAuthInfo()
        {
            if (!File.Exists(_lastAuthFile))
                return null;
            try
            {
                var xml = Utils.XmlHelper.ExclusiveDecryptAndRead(_lastAuthFile);
                return new AuthInfo(xml);
            }
            catch(Exception e)
            {
                // Any failure, such as data encrypted with another key or a missing required
                // element, yields null auth instead of failing the whole session read.
                _log.Error(e);
                return null;
            }
        }

        public void DeleteSession()
        {
            FileHelper.TryDelete(_lastLoginFile);
        }

        public void DeleteAuthInfo()
        {
            FileHelper.TryDelete(_lastAuthFile);
        }

        public void FlagSessionForAuth(DateTimeOffset? when)
        {
            var session = GetSession();
            if (session == null) return;
            // An earlier pending flag is kept: if NeedAuth is already 10:00, a call with 11:00
            // leaves it at 10:00, while a call with null clears it.
            if (session.NeedAuth == null || when == null)
                session.NeedAuth = when;
            SaveSession(session);
        }
    }
}
