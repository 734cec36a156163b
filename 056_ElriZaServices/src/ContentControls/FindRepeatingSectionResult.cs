/*
 * Carries what RepeatingSectionFinder.Find learned: the repeating-section control if any, whether
 * its tag still needs properties set, and its mapping and Id.
 */
using Microsoft.Office.Interop.Word;

namespace ElriZa.Services.ContentControls
{
    public class FindRepeatingSectionResult
    {
        public ContentControl RepeatingSection { get; set; }

        public bool IsFound { get; set; }

        public bool NeedToSetProperties { get; set; }

        public string Mapping { get; set; }

        public string Id { get; set; }

        public bool RepeatTableRow { get; set; }

    }
}
