using System.Runtime.InteropServices;

namespace ElriZa.Services.Utils
{
    public static class ComObjects
    {
        /// <summary>
        /// Marshal.ReleaseComObject for Office objects; objects that are not COM wrappers hold no
        /// COM reference, so there is nothing to release.
        /// </summary>
        public static int Release(object comObject)
        {
            return Marshal.IsComObject(comObject) ? Marshal.ReleaseComObject(comObject) : 0;
        }

        /// <summary>Marshal.FinalReleaseComObject, as Release.</summary>
        public static int FinalRelease(object comObject)
        {
            return Marshal.IsComObject(comObject) ? Marshal.FinalReleaseComObject(comObject) : 0;
        }
    }
}
