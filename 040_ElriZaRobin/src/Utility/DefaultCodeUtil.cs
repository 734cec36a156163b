/*
 * Builds starter script text for a calculation: a result variable set to a default for the return
 * type, a localised comment, then a return. The whole text is then Base64-encoded.
 */
using System.Text;
using ElriZa.Content.Contracts.Models;
using ElriZa.Robin.Common.Localisation;
using ElriZa.Utilities.Extensions;


namespace ElriZa.Robin.Utility
{
    public static class DefaultCodeUtil
    {
        public static string CreateDefaultCode(DataType returnDataType)
        {
            string defaultReturnValue;
            if(returnDataType == DataType.Number)
            {
                defaultReturnValue = "0";
            }
            else if (returnDataType == DataType.Boolean)
            {
                defaultReturnValue = "false";
            }
            else if (returnDataType == DataType.Array)
            {
                defaultReturnValue = "[]";
            }
            else
            {
                // Any type other than Number, Boolean and Array starts as an empty string literal.
                defaultReturnValue = "\"\"";
            }


            var sb = new StringBuilder();
            sb.AppendLine($"var result = {defaultReturnValue};");
            sb.AppendLine();
            sb.AppendLine("//" + LocalisationUtils.GetResource("addEditCalculationWindow_DefaultCodeComment_DisplayValue"));
            sb.AppendLine();
            sb.Append($"return result;");

            // The script is returned encoded, not as plain text.
            return sb.ToString().Base64Encode();
        }
    }

}
