/*
 * Plain data types that describe an invoice layout: a layout id and a list of section tables. Each
 * table carries JS and XPath locations, a title, its table field and printed columns keyed by
 * string. Each column carries header, paths, order, format, type, width, alignment and total
 * paths.
 */
using System.Collections.Generic;

namespace ElriZa.Content.Models
{
    public class InvoiceTemplateModel
    {
		public string LayoutId { get; set; }

		public List<InvoiceTable> InvoiceSections { get; set; } = new List<InvoiceTable>();

		public const string INVOICE_SECTIONS_JSPATH = "apiTables.BulkInvoice.InvoiceSections";
        public const string SECTION_SUMMARY_JSPATH = "apiTables.BulkInvoice.SectionSummary";

	}

    public class InvoiceTable
    {
        public string TableJsPath { get; set; }

        public string TableXpath { get; set; }

        /// <summary>
        /// Has no initializer, so it is null until assigned, unlike InvoiceSections.
        /// </summary>
        public Dictionary<string, ColumnInfo> PrintColumns { get; set; }

        public LeapTableField TableField { get; set; }

        public string Title { get; set; }
    }

	public class ColumnInfo
	{
		public string Id { get; set; }
		public string HeaderText { get; set; }

		public string ColumnName { get; set; }
		
		public string JsPath { get; set; }

		public string Xpath { get; set; }

		public int Order { get; set; }

		public string Format { get; set; }

		public bool HasTotal { get; set; }

		public string DataType { get; set; }

		/// <summary>
		/// Width in dxa, twentieths of a point, the unit Word uses for table widths; 1440 is one
		/// inch.
		/// </summary>
		public int Width_Dxa { get; set; }

		public ColumnAlignment Alignment { get; set; }

		public string TotalJsPath { get; set; }
		public string TotalXPath { get; set; }
	}
}
