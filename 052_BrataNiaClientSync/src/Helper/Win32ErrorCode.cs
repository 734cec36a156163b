/*
 * Named Win32 system error codes, each written in hex with its decimal value beside it, for
 * comparison against error numbers returned by Windows calls.
 */
namespace BrataNia.Client.Sync.Helper
{
    public static class Win32ErrorCode
    {
        public const int Error_Sharing_Violation = 0x20;            //32
        public const int Error_Lock_Violation = 0x21;               //33
        public const int Error_Wrong_Disk = 0x22;                   //34
        public const int Error_Sharing_Buffer_Exceeded = 0x24;      //36
        public const int Error_Handle_Disk_Full = 0x27;             //39
        public const int Error_Not_Supported = 0x32;                //50
        /// <summary>
        /// Declared out of numeric order: 0x26 sits between 0x27 and 0x32.
        /// </summary>
        public const int Error_Handle_EOF = 0x26;                   //38
        public const int Error_Adap_HDW_Err = 0x39;                 //57
        public const int Error_Network_Busy = 0x36;                 //54
        /// <summary>
        /// Given in decimal only, with no hex form.
        /// </summary>
        public const int Error_Access_Denied = 5;
    }
}
