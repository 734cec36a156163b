namespace ElriZa.Robin.FieldProperties
{
    using System.Collections.Generic;

    using Microsoft.Office.Interop.Word;

    public interface IContext
    {
        /// <summary>
        /// The Word content controls whose properties are shown.
        /// </summary>
        IList<ContentControl> ContentControls { get; set; }
    }
}
