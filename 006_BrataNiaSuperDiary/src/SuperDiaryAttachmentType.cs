namespace BrataNia.SuperDiary
{
    /// <summary>
    /// Values of SuperDiaryAttachment.Type (the JSON field "type"): File is a local file that the
    /// client uploads before saving the appointment or task.
    /// </summary>
    public static class SuperDiaryAttachmentType
    {
        public const int File = 1;
    }
}
