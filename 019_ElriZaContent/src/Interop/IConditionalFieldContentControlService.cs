/*
 * Declares a Word service for conditional fields. It covers content controls for
 * LeapConditionalField items, their custom XML, reading and loading values, and selection and
 * removal. Every member takes a Word Document, and most also take a string id.
 */
using ElriZa.Content.Models;
using Microsoft.Office.Interop.Word;
using System.Collections.Generic;

namespace ElriZa.Content.Interop
{
    public interface IConditionalFieldContentControlService
    {
        /// <summary>
        /// Returns a ContentControl for the given Word range. The position argument is optional and
        /// defaults to -1 when a caller omits it.
        /// </summary>
        ContentControl AddConditionalFieldControl(Document wordDocument, LeapConditionalField conditionalField, Range rng, int position = -1);

        /// <summary>
        /// Takes the same optional position argument, with the same -1 default, as
        /// AddConditionalFieldControl.
        /// </summary>
        void AddOrUpdateConditionalFieldCustomXml(Document wordDocument, LeapConditionalField conditionalField, int position = -1);

        void BindConditionalField(Document wordDocument, ContentControl contentControl, string id);

        void FixBindingOfConditionalFields(Document document);

        List<string> GetConditionalFieldsFieldsList(Document wordDocument);

        /// <summary>
        /// Takes the whole list of conditional fields and returns one Word Range.
        /// </summary>
        Range GetInsertionPoint(Document wordDocument, List<LeapConditionalField> conditionalFields);

        void LoadConditionalValues(Document document);

        void LoadValueToContentControl(Document wordDocument, string id, string value);

        string ReadContentControlWordOpenXml(Document wordDocument, string id);

        string ReadValueFromContentControl(Document wordDocument, string id);

        void RemoveConditionalFieldControl(Document wordDocument, string id);

        void RemoveConditionalFieldCustomXml(Document wordDocument, string id);

        ContentControl SelectContentControl(Document wordDocument, string id);

        /// <summary>
        /// Here valueIndex is a required int, unlike the optional position on the add methods.
        /// </summary>
        void SetConditionalFieldValueInCustomXml(Document wordDocument, string id, string value, int valueIndex);

        void UpdateContentControlName(Document wordDocument, string id, string name);

        /// <summary>
        /// Looks a control up by id, as SelectContentControl does, and also returns a
        /// ContentControl.
        /// </summary>
        ContentControl GetConditionalContentControl(Document wordDocument, string id);
    }
}
