/*
 * Carries everything needed to insert or describe one matter field: table and field ids, document
 * names, data type, JsPath, operation, current value and card ids. The constructors copy these
 * from an ILeapTable and a LocalAlbeRel, and optionally read the field's current value from the
 * matter. Both constructors also write the chosen operation back onto the passed LocalAlbeRel.
 */
using ElriZa.Content.Contracts.Models;
using ElriZa.Services.Contracts;
using ElriZa.Services.Models;

namespace ElriZa.Services.ContentControls
{
    public class MatterFieldInfo
    {
        public string TableId { get; set; }

        public string FieldId { get; set; }

        public string FileOrder { get; set; }

        public string TableDocName { get; set; }

        public string FieldDocName { get; set; }

        public string DataType { get; set; }

        public string JsPath { get; set; }
        
        public LeapValueOps Op { get; set; }

        public string Value { get; set; }

        public string MatterCardId { get; set; }

        public string CardId { get; set; }
       
        public string SaveTo { get; set; }

        public string Description { get; set; }

        public string Name { get; set; }

        public MatterFieldInfo()
        {
        }

        public MatterFieldInfo(ILeapTable leapTable, LocalAlbeRel albeRel, string column, LeapValueOps op = LeapValueOps.NONE, ITalveRexumentInfo talveRexumentInfo = null)
        {
            TableId = leapTable.Id;
            FieldId = albeRel.Id;
            FileOrder = leapTable.FileOrder;
            TableDocName = leapTable.DocName;
            // The chained assignment sets the operation on the passed albeRel as well, so the
            // caller's object changes too.
            Op = albeRel.Op = op;
            MatterCardId = leapTable.MatterCardId;
            CardId = leapTable.CardId;
            SaveTo = albeRel.SaveTo;
            Description = albeRel.Description;
            Name = albeRel.Name;

            if (string.IsNullOrEmpty(column))
            {
                DataType = albeRel.DataType;
                FieldDocName = albeRel.DocName;
                JsPath = albeRel.JsPath;

                if (talveRexumentInfo != null)
                {
                    Value = albeRel.GetValueFromMatter(talveRexumentInfo);
                }
            }
            else
            {
                DataType = "string";
                FieldDocName = albeRel.DocName + "/@" + column;
                JsPath = albeRel.JsPath + "[0]." + column;

                if (talveRexumentInfo != null)
                {
                    // The value is read from a copy carrying the column's type, doc name and path,
                    // so the passed albeRel keeps its own DocName, JsPath and DataType.
                    var cloned = albeRel.Copy();
                    cloned.DataType = DataType;
                    cloned.DocName = FieldDocName;
                    cloned.JsPath = JsPath;

                    Value = cloned.GetValueFromMatter(talveRexumentInfo);
                }
            }
        }

        /// <summary>
        /// Covers the whole field without a column. Value is read from a workbook rather than a
        /// document. Description and Name are not set here and stay null.
        /// </summary>
        public MatterFieldInfo(ILeapTable leapTable, LocalAlbeRel albeRel, LeapValueOps op = LeapValueOps.NONE, ILeapWorkbookInfo leapWorkbookInfo = null)
        {
            TableId = leapTable.Id;
            FieldId = albeRel.Id;
            FileOrder = leapTable.FileOrder;
            TableDocName = leapTable.DocName;
            FieldDocName = albeRel.DocName;
            DataType = albeRel.DataType;
            Op = albeRel.Op = op;
            JsPath = albeRel.JsPath;
            MatterCardId = leapTable.MatterCardId;
            CardId = leapTable.CardId;
            SaveTo = albeRel.SaveTo;

            if (leapWorkbookInfo != null)
            {
                Value = albeRel.GetValueFromMatter(leapWorkbookInfo);
            }
        }
    }
}
