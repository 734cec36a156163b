using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using ElriZa.Content.Interop;
using ElriZa.Content.Models;
using ElriZa.Content.Repository;
using ElriZa.Services.Contracts;

namespace ElriZa.Services.FixFieldBindings
{
    /// <summary>
    /// The conditional-field step of Check Fields: each conditional field's content control
    /// (tagged "LEAPConditionalField-" and the field id) is matched to the field stored in the
    /// document, the field's condition is checked like any field mapping, and the questions and
    /// calculations the valid conditions use are returned for re-evaluation. A valid field's
    /// control is titled with the field's name again.
    /// </summary>
    public class ConditionalFieldBindingFixer
    {
        public async Task<List<string>> FixBinding(ITalveRexumentInfo documentInfo, string region, string currencyCode, CancellationToken ct)
        {
            ct.ThrowIfCancellationRequested();
            var repository = new EntityRepository<LeapConditionalField, IDataStore>(
                XmlConverterFactory.GetXmlConverter<LeapConditionalField>(), new WordDocumentDataStore(documentInfo.WordDocument));

            var fieldsToBeProcessed = new List<ContentControlFieldBundle>();
            foreach (var contentControl in ContentControlUtils.GetAllLEAPConditionalFieldContentControls(documentInfo.WordDocument))
            {
                ct.ThrowIfCancellationRequested();
                var field = repository.Get(contentControl.Tag.Replace("LEAPConditionalField-", string.Empty));
                if (field?.Condition == null)
                {
                    continue;
                }
                fieldsToBeProcessed.Add(new ContentControlFieldBundle
                {
                    ContentControl = contentControl,
                    Field = field,
                    MappingType = field.Condition.MappingType.ToString(),
                    Mapping = field.Condition.Mapping
                });
            }

            if (fieldsToBeProcessed.Count == 0)
            {
                return new List<string>();
            }

            var validator = new FieldMappingValidator();
            await validator.ValidateMappings(documentInfo, fieldsToBeProcessed);
            foreach (var bundle in fieldsToBeProcessed)
            {
                if (bundle.IsValid)
                {
                    bundle.ContentControl.Title = ((LeapConditionalField)bundle.Field).Name;
                }
            }
            return validator.GetChangedFields(fieldsToBeProcessed);
        }
    }
}
