/*
 * Builds a session context from string settings: it copies the session id, joins the table id and
 * order into a default file id, and parses the person instance as an integer.
 */
using ValbeLio.Api;
using ValbeLio.Api.Model;
using System.Linq;

namespace ElriZa.Services.Extensions
{
    public static class SessionContextUtil
    {
        /// <summary>
        /// Create a session context from the given values
        /// </summary>
        /// <param name="sessionId"></param>
        /// <param name="defaultTableId"></param>
        /// <param name="defaultTableOrder"></param>
        /// <param name="defaultPersonInstance"></param>
        /// <returns></returns>
        public static IContext GetSessionContext(string sessionId, string defaultTableId, string defaultTableOrder, string defaultPersonInstance)
        {
            // An empty or null person instance becomes 0; any other value goes through int.Parse,
            // which throws FormatException for text such as "abc".
            var context = new SessionContext()
            {
                SessionId = sessionId,
                DefaultFileId = GetDefaultFileId(defaultTableId, defaultTableOrder),
                PersonInstance = !string.IsNullOrEmpty(defaultPersonInstance) ? int.Parse(defaultPersonInstance) : 0
            };

            return context;
        }

        private static string GetDefaultFileId(string defaultTableId, string defaultTableOrder)
        {
            // Both parts must be present: table "12" with order "3" gives "12;3", while a missing
            // part gives an empty string.
            if (!string.IsNullOrEmpty(defaultTableId)
                && !string.IsNullOrEmpty(defaultTableOrder)
                )
            {
                return (defaultTableId + ";" + defaultTableOrder);
            }

            return string.Empty;
        }
    }
}
