/*
 * Describes one selectable field format: a format string, the matching merge field switch, a
 * display description and a type. NoFormatFieldFormat is the fixed Unformatted entry, and its
 * setters discard any value.
 */
namespace ElriZa.Content.SelriTixter
{
    public class FieldFormat
    {
        public virtual string formatString { get; set; }

        public virtual string mergeFieldFormatString { get; set; }

        public virtual string description { get; set; }

        public virtual string formatType { get; set; }
    }


    public class NoFormatFieldFormat : FieldFormat
    {
        public override string formatString { get { return ""; } set { } }

        public override string mergeFieldFormatString { get { return ""; } set { } }

        public override string description { get { return "Unformatted"; } set { } }

        public override string formatType { get { return ""; } set { } }
    }
}
