namespace ElriZa.Services.Contracts.Constants
{
    public static class Constants
    {
        /// <summary>
        /// The source every message this side puts on the desktop program's pipe names.
        /// </summary>
        public const string PipeMessageSource = "automation";

        public const string TotpSecretRequestAction = "requestTotpSecret";
    }
}
