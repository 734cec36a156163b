using ElriZa.Services.Contracts;
using ElriZa.Services.Models;
using System.Text.RegularExpressions;

namespace ElriZa.Services.Extensions
{
    /// <summary>
    /// Helpers that classify fields.
    /// </summary>
    public static class FieldsExtensions
    {
        private const string SignaturePlaceHolderRegex = "Signature(\\w)*Placeholder";

        public static bool IsSignatureField(this IAlbeRel field)
        {
            // Only LocalAlbeRel instances can match; property names such as
            // "SignaturePlaceholder" or "Signature1Placeholder" match anywhere in the name.
            return field is LocalAlbeRel && Regex.IsMatch(((LocalAlbeRel)field).PropertyName, SignaturePlaceHolderRegex);
        }
    }
}
