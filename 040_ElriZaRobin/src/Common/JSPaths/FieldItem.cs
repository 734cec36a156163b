/*
 * Models entries of a field tree and picks a FieldsFilter for each InsertFieldsMode. A field entry
 * wraps an IAlbeRel, and a column entry is a named child of another entry. Only array-typed field
 * entries built without hideColumns get a Columns list; every other entry keeps it null.
 */
using System.Collections.Generic;

using ElriZa.Services.Contracts;
using ElriZa.Services.Contracts.Enums;
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Robin.Common.JSPaths
{
	public class FieldItem
	{
		public FieldItemType FieldItemType { get; set; }
		public string Name { get; set; }
		public List<object> Columns { get; set; } = null;
		public IAlbeRel Field { get; set; } = null;
		public FieldItem Parent { get; set; } = null;
		public bool IsHiddenField{ get; set; } = false;

		/// <summary>
		/// Column entry: Field and Columns stay null and IsHiddenField stays false, and only Parent
		/// links it back to the entry it belongs to.
		/// </summary>
		public FieldItem(FieldItem parent, string columnName)
		{
			FieldItemType = FieldItemType.Column;
			Name = columnName;
			Parent = parent;
		}

		public FieldItem(IAlbeRel field, bool hideColumns = false)
		{

			FieldItemType = FieldItemType.Field;
			Name = field.Name;
			Field = field;

			this.IsHiddenField = field.Hidden;

			// Columns starts as a one-item list holding the string "Loading". For example,
			// DataType "Array" with hideColumns false gives ["Loading"], while "Boolean", or any
			// type with hideColumns true, leaves Columns null.
			if (!hideColumns && Field.DataType == "Array")
			{
				Columns = new List<object> { "Loading" };
			}

		}
	}

	public class FieldsFilterFactory
	{
		/// <summary>
		/// Previous and ExcelDataSource produce the same filter, and any mode not listed gets a
		/// filter with no properties set.
		/// </summary>
		public static FieldsFilter GetFilter(InsertFieldsMode mode)
		{
			switch (mode)
			{
				case InsertFieldsMode.Signature:
					return new FieldsFilter() { SignatureFieldsOnly = true };
				case InsertFieldsMode.Previous:
					return new FieldsFilter() { HideColumns = true };
				case InsertFieldsMode.Boolean:
					return new FieldsFilter() { HideColumns = true, AllowedTypes = new string[] { "Boolean" } };
				case InsertFieldsMode.Repeating:
					return new FieldsFilter() { HideColumns = true, AllowedTypes = new string[] { "Array" } };
				case InsertFieldsMode.HTML:
					return new FieldsFilter() { HideColumns = false, DisallowedTypes = new string[] { "Array" } };
				case InsertFieldsMode.ExcelDataSource:
					return new FieldsFilter() { HideColumns = true };
				default:
					return new FieldsFilter();
			}
		}
	}
}
