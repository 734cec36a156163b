/*
 * Decides whether a matter fits a free-text search. The text is split on whitespace into terms,
 * and every term must appear, ignoring case, somewhere in one of the matter's nine descriptive
 * fields.
 */
using ElriZa.Services.Contracts.Model;
using System;

namespace ElriZa.Robin.AssignToMatter.MatterList
{
    public static class MatterSearchMatcher
    {
        /// <summary>
        /// A blank search term matches everything, and this is checked before the null-matter test,
        /// so even a null matter passes a blank search. Example: "abc 12" matches a matter with
        /// FirstDescription "Abc Ltd" and FileNumber "1234", but "abc 99" fails when no field
        /// contains "99".
        /// </summary>
        public static bool IsMatch(MatterInfo matterInfo, string searchTerm)
        {
            if (string.IsNullOrWhiteSpace(searchTerm))
            {
                return true;
            }

            if (matterInfo == null)
            {
                return false;
            }

            var searchableFields = GetSearchableFields(matterInfo);

            foreach (var term in SplitIntoTerms(searchTerm))
            {
                if (!ContainsTerm(searchableFields, term))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// A null separator array splits on any whitespace character, and empty entries from
        /// repeated spaces are dropped.
        /// </summary>
        static string[] SplitIntoTerms(string searchTerm)
        {
            return searchTerm.Split(
                (char[])null,
                StringSplitOptions.RemoveEmptyEntries);
        }

        static string[] GetSearchableFields(MatterInfo matterInfo)
        {
            return new[]
            {
                matterInfo.FirstDescription,
                matterInfo.FirstLongDescription,
                matterInfo.SecondDescription,
                matterInfo.FileNumber,
                matterInfo.MatterType,
                matterInfo.MatterStatus,
                matterInfo.StaffInitials,
                matterInfo.MatterState,
                matterInfo.CustomDescription
            };
        }

        /// <summary>
        /// Null fields are skipped, because the null-conditional result is not &gt;= 0.
        /// </summary>
        static bool ContainsTerm(string[] searchableFields, string term)
        {
            foreach (var field in searchableFields)
            {
                if (field?.IndexOf(
                    term,
                    StringComparison.InvariantCultureIgnoreCase) >= 0)
                {
                    return true;
                }
            }

            return false;
        }
    }
}
