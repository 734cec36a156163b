/*
 * Contract for field format strings: it derives a format string from content controls and legacy
 * fields, then applies one to a list or to a single content control or merge field.
 */
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;

namespace ElriZa.Services
{
    public interface IFieldFormatService
    {
        string GetFormatString(IList<ContentControl> contentControls, IList<Field> fields, ElriZa.Services.Contracts.ITalveRexumentInfo talveRexumentInfo);
        void FormatContentControls(IList<ContentControl> contentControls, string formatString);
        void FormatLegacyFields(IList<Field> fields, string mergeFieldFormatString);
        void FormatContentControl(ContentControl cc, string formatString);
        void FormatMergefield(Field mergefield, string formatString);
        string GetMergefieldFormat(Field field);
    }
}
