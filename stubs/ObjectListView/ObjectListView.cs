// Stand-in for ObjectListView (BrightIdeasSoftware), with only the members the parts call: a WinForms
// ListView that shows model objects, one column per property named by the column's AspectName.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace BrightIdeasSoftware
{
    public class OLVColumn : ColumnHeader
    {
        public string AspectName { get; set; }
        public StringAlignment? CellVerticalAlignment { get; set; }
        public bool CheckBoxes { get; set; }
        public Font HeaderFont { get; set; }
        public BaseRenderer Renderer { get; set; }

        /// <summary>The text of the model's AspectName property, or "" where it has none.</summary>
        public string GetStringValue(object model)
        {
            if (model == null || string.IsNullOrEmpty(AspectName)) return "";
            var property = model.GetType().GetProperty(AspectName);
            var value = property != null ? property.GetValue(model, null) : null;
            return value == null ? "" : value.ToString();
        }
    }

    public class OLVListItem : ListViewItem
    {
        public OLVListItem(object rowObject)
        {
            RowObject = rowObject;
        }

        public object RowObject { get; }
    }

    public class ObjectListView : ListView, System.ComponentModel.ISupportInitialize
    {
        private readonly List<object> objects = new List<object>();

        public ObjectListView()
        {
            View = View.Details;
        }

        public List<OLVColumn> AllColumns { get; } = new List<OLVColumn>();
        public bool CellEditUseWholeCell { get; set; }
        public int RowHeight { get; set; } = -1;
        public bool ShowHeaderInAllViews { get; set; } = true;
        public bool OwnerDrawnHeader { get; set; }
        public Color SelectedBackColor { get; set; }
        public Color SelectedForeColor { get; set; }
        public IEnumerable Objects => objects;

        public OLVColumn GetColumn(int index) => (OLVColumn)Columns[index];

        // The forms' designer code brackets its settings with these.
        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Shows the columns of AllColumns in the list, in their order.</summary>
        public void RebuildColumns()
        {
            Columns.Clear();
            foreach (var column in AllColumns) Columns.Add(column);
            BuildList();
        }

        public void AddObjects(ICollection modelObjects)
        {
            if (modelObjects == null) return;
            if (Columns.Count == 0 && AllColumns.Count > 0) foreach (var column in AllColumns) Columns.Add(column);
            foreach (var model in modelObjects)
            {
                objects.Add(model);
                Items.Add(MakeItem(model));
            }
        }

        public void SetObjects(IEnumerable modelObjects)
        {
            objects.Clear();
            if (modelObjects != null) foreach (var model in modelObjects) objects.Add(model);
            BuildList();
        }

        private void BuildList()
        {
            Items.Clear();
            foreach (var model in objects) Items.Add(MakeItem(model));
        }

        private OLVListItem MakeItem(object model)
        {
            var item = new OLVListItem(model);
            var first = true;
            foreach (ColumnHeader header in Columns)
            {
                var text = header is OLVColumn column ? column.GetStringValue(model) : "";
                if (first) item.Text = text; else item.SubItems.Add(text);
                first = false;
            }
            return item;
        }
    }

    /// <summary>Draws one cell: its background, then its text in the foreground colour.</summary>
    public class BaseRenderer
    {
        private string text = "";

        public virtual void ConfigureSubItem(DrawListViewSubItemEventArgs e, Rectangle cellBounds, object model)
        {
            text = e.SubItem?.Text ?? "";
            DrawBackground(e.Graphics, cellBounds);
            TextRenderer.DrawText(e.Graphics, text, e.SubItem?.Font ?? SystemFonts.DefaultFont, cellBounds, GetForegroundColor(), TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
        }

        public virtual Color GetForegroundColor() => Color.Black;

        public string GetText() => text;

        protected virtual void DrawBackground(Graphics g, Rectangle r)
        {
            using (var brush = new SolidBrush(Color.White)) g.FillRectangle(brush, r);
        }
    }
}
