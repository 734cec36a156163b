using System.Collections.Generic;
using System.Linq;
using ElriZa.Services.Contracts;
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services
{
    public interface ISelectedFieldsService
    {
        IList<ContentControl> GetSelectedContentControls(ITalveRexumentInfo talveRexumentInfo, bool includeParents);
        SelectedFields GetSelectedFields(ITalveRexumentInfo talveRexumentInfo);
    }

    /// <summary>
    /// The fields a selection holds: content controls and legacy merge fields.
    /// </summary>
    public class SelectedFields
    {
        public IList<ContentControl> ContentControls { get; set; } = new List<ContentControl>();
        public IList<Field> Mergefields { get; set; } = new List<Field>();
    }

    /// <summary>
    /// The fields the selection touches; the content controls it sits in count when asked
    /// (includeParents), and always for the field format dialog.
    /// </summary>
    public class SelectedFieldsService : ISelectedFieldsService
    {
        public IList<ContentControl> GetSelectedContentControls(ITalveRexumentInfo talveRexumentInfo, bool includeParents)
        {
            var range = talveRexumentInfo.WordDocument.Application.Selection.Range;
            var result = range.ContentControls.Cast<ContentControl>().ToList();
            for (var parent = range.ParentContentControl; includeParents && parent != null; parent = parent.ParentContentControl)
            {
                if (!result.Contains(parent)) result.Add(parent);
            }
            return result;
        }

        public SelectedFields GetSelectedFields(ITalveRexumentInfo talveRexumentInfo)
        {
            var range = talveRexumentInfo.WordDocument.Application.Selection.Range;
            return new SelectedFields
            {
                ContentControls = GetSelectedContentControls(talveRexumentInfo, true),
                Mergefields = range.Fields.Cast<Field>().Where(f => f.Type == WdFieldType.wdFieldMergeField).ToList()
            };
        }
    }
}
