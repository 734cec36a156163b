namespace ElriZa.Robin
{
    /// <summary>
    /// Fixed texts the dialogs put into documents.
    /// </summary>
    internal static class RobinResources
    {
        internal static class RobinResourcesData
        {
            internal static class Files
            {
                /// <summary>
                /// The value a new test row of a conditional field starts with.
                /// </summary>
                internal const string Words_DEFAULT_LEAP_CONDITIONAL_FIELD_CONDITIONAL_VALUE = "Value";
            }
        }
    }
}
