using ValbeLio.Api.Model;

namespace ValbeLio.Api
{
    public class Utils
    {
        /// <summary>
        /// Maps an ObjectType value to its camelCase name; for example, ObjectType.MATTER_CARD
        /// returns "matterCard". Any value without a case falls to the default branch and returns
        /// an empty string instead of throwing.
        /// </summary>
        public static string GetObjecType(ObjectType objecttype)
        {
            switch ( objecttype )
            {
                case ObjectType.FIRM: return "firm";
                case ObjectType.MATTER: return "matter";
                case ObjectType.DOCUMENT: return "document";
                case ObjectType.CARD: return "card";
                case ObjectType.DEFINABLETABLE: return "definableTable";
                case ObjectType.MATTER_CARD: return "matterCard";
                default: return "";
            }
        }
    }
}
