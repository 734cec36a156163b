namespace ElriZa.Robin.Common
{
    /// <summary>
    /// Names shared by the dialogs, such as the caption of error messages.
    /// </summary>
    public static class LEAPConstants
    {
        public const string AppName = "LEAP";
    }
}
