namespace ElriZa.Robin.Common.MatterFields
{
    public class FieldTag
    {
        public string Tag { get; set; }
        /// <summary>
        /// Holds a hex colour string such as "#4F6BED".
        /// </summary>
        public string TagColor { get; set; }  //Display color service or UI layer can pick a random color from the pallet.
    }
}
