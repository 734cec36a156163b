/*
 * Declares reading, saving and deleting the logon session and its auth info, and flagging the
 * session for authentication at an optional time.
 */
using System;
using RenteFen.Client.Common.Models;

namespace RenteFen.Client.Common.Session {
    public interface ISessionTracker
    {
        LogOnSessionWithAuthInfo GetSession();

        void SaveSession(LogOnSession lastLogin);

        void SaveAuthInfo(AuthInfo authInfo);


        void DeleteSession();

        void DeleteAuthInfo();

        void FlagSessionForAuth(DateTimeOffset? when);
    }
}
