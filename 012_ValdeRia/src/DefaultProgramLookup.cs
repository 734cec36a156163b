/*
 * Asks the Windows shell, through AssocQueryString in Shlwapi, which program is registered for a
 * file extension such as ".pdf", and returns that executable's path. The private overload makes
 * two calls: the first passes no buffer to learn the needed length, and the second fills a buffer
 * of that length. Any other result from either call becomes an InvalidOperationException.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace ValdeRia
{
    public class DefaultProgramLookup
    {
        [DllImport("Shlwapi.dll", CharSet = CharSet.Auto, SetLastError = true)]
        static extern UInt32 AssocQueryString(AssocF flags, AssocStr str, string pszAssoc,
            string pszExtra, [Out] StringBuilder pszOut, ref UInt32 pcchOut);

        public static string GetDefaultProgramPath(string extension)
        {
            return AssocQueryString(AssocStr.Executable, extension);
        }

        /// <summary>
        /// With a null output buffer the API returns S_FALSE (1) and stores the required character
        /// count, terminating null included, in length; the second call must then return S_OK (0).
        /// </summary>
        static string AssocQueryString(AssocStr association, string extension)
        {
            uint length = 0;
            if (AssocQueryString(AssocF.None, association, extension, null, null, ref length) != 1)
            {
                throw new InvalidOperationException("Could not determine associated string");
            }

            var sb = new StringBuilder((int)length); 
            if (AssocQueryString(AssocF.None, association, extension, null, sb, ref length) != 0)
            {
                throw new InvalidOperationException("Could not determine associated string");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Only None is passed here; the other values mirror the API's ASSOCF flags.
        /// </summary>
        [Flags]
        enum AssocF : uint
        {
            None = 0,
            Init_NoRemapCLSID = 0x1,
            Init_ByExeName = 0x2,
            Open_ByExeName = 0x2,
            Init_DefaultToStar = 0x4,
            Init_DefaultToFolder = 0x8,
            NoUserSettings = 0x10,
            NoTruncate = 0x20,
            Verify = 0x40,
            RemapRunDll = 0x80,
            NoFixUps = 0x100,
            IgnoreBaseClass = 0x200,
            Init_IgnoreUnknown = 0x400,
            Init_FixedProgId = 0x800,
            IsProtocol = 0x1000,
            InitForFile = 0x2000
        }

        enum AssocStr
        {
            Command = 1,
            Executable,
            FriendlyDocName,
            FriendlyAppName,
            NoOpen,
            ShellNewValue,
            DDECommand,
            DDEIfExec,
            DDEApplication,
            DDETopic,
            InfoTip,
            QuickTip,
            TileInfo,
            ContentType,
            DefaultIcon,
            ShellExtension,
            DropTarget,
            DelegateExecute,
            SupportedUriProtocols,
            Max
        }
    }
}
