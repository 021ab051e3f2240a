// Stand-in for DevExpress.XtraGrid (GridControl with a BandedGridView) of the chromatography data
// system: a DataGridView in virtual mode shows the DataSource's rows through the columns'
// FieldName (read and written by reflection) and raises the view's events.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.BandedGrid;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;

namespace DevExpress.XtraGrid
{
    public class StyleCollection
    {
        private readonly Dictionary<string, ViewStyleEx> styles = new Dictionary<string, ViewStyleEx>();
        /// <summary>
        /// The styles are only stored and never used in drawing, unlike DevExpress, where views
        /// paint with their styles.
        /// </summary>
        public void AddReplace(string name, ViewStyleEx style) { styles[name] = style; }
    }

    public class EmbeddedNavigator { public string Name { get; set; } }

    public class GridControl : Control, ISupportInitialize
    {
        private object dataSource;
        private BandedGridView mainView;
        /// <summary>
        /// The stub shows rows through a WinForms DataGridView in virtual mode, whereas the real
        /// GridControl paints its views itself.
        /// </summary>
        internal readonly DataGridView Table = new DataGridView
        {
            Dock = DockStyle.Fill, VirtualMode = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false,
            RowHeadersVisible = false, SelectionMode = DataGridViewSelectionMode.CellSelect, MultiSelect = false,
            AllowUserToResizeRows = false
        };

        public GridControl() { Controls.Add(Table); }

        public StyleCollection Styles { get; } = new StyleCollection();
        public EmbeddedNavigator EmbeddedNavigator { get; } = new EmbeddedNavigator();

        public BandedGridView MainView
        {
            get { return mainView; }
            set { mainView = value; mainView.GridControl = this; }
        }

        public object DataSource
        {
            get { return dataSource; }
            set
            {
                if (Table.IsCurrentCellInEditMode) Table.CancelEdit();
                dataSource = value;
                RefreshDataSource();
            }
        }

        /// <summary>
        /// Only an IList gives rows in this stub. A DataTable or other IListSource shows nothing
        /// here, while the real GridControl binds to them.
        /// </summary>
        internal IList Rows => dataSource as IList;

        public void RefreshDataSource()
        {
            int focused = mainView != null ? mainView.FocusedRowHandle : -1;
            if (mainView != null) mainView.BuildColumns();
            Table.RowCount = Rows == null ? 0 : Rows.Count;
            if (mainView != null) mainView.FocusedRowHandle = focused;
            Table.Invalidate();
        }

        public void BeginInit() { }
        public void EndInit() { }
    }
}

namespace DevExpress.XtraGrid.Columns
{
    [Flags] public enum ColumnOptions { None = 0, FixedWidth = 1, CanEdit = 2 }
    public enum FixedStyle { None, Left, Right }

    public class GridColumn
    {
        public string FieldName { get; set; }
        public string Caption { get; set; }
        public int Width { get; set; } = 75;
        public int MinWidth { get; set; }
        public int VisibleIndex { get; set; }
        public ColumnOptions Options { get; set; }
    }
}

namespace DevExpress.XtraGrid.Views.Base
{
    public enum ScrollVisibility { Auto, Always, Never }

    public class RowCellCustomDrawEventArgs : EventArgs
    {
        public int RowHandle { get; internal set; }
        public GridColumn Column { get; internal set; }
        public Rectangle Bounds { get; internal set; }
        public Graphics Graphics { get; internal set; }
        public bool Handled { get; set; }
    }
    public delegate void RowCellCustomDrawEventHandler(object sender, RowCellCustomDrawEventArgs e);
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public class CustomRowCellEditEventArgs : EventArgs
    {
        public int RowHandle { get; internal set; }
        public GridColumn Column { get; internal set; }
        public RepositoryItem RepositoryItem { get; set; }
    }
    public delegate void CustomRowCellEditEventHandler(object sender, CustomRowCellEditEventArgs e);
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        public bool InRowCell { get; internal set; }
        public int RowHandle { get; internal set; } = -1;
        public GridColumn Column { get; internal set; }
    }
}

namespace DevExpress.XtraGrid.Views.Layout { internal class Namespace { } }
namespace DevExpress.XtraGrid.Views.Card { internal class Namespace { } }

namespace DevExpress.XtraGrid.Views.BandedGrid
{
    public class BandedGridColumn : GridColumn { }

    public class GridBand
    {
        public string Caption { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Fixed is ignored in this stub, whereas the real grid pins such a band to the left or
        /// right edge.
        /// </summary>
        public FixedStyle Fixed { get; set; }
        public int MinWidth { get; set; }
        public int Width { get; set; }
        public List<BandedGridColumn> Columns { get; } = new List<BandedGridColumn>();
    }

    public class GridBandCollection : List<GridBand> { public new void AddRange(IEnumerable<GridBand> bands) { base.AddRange(bands); } }

    public class OptionsCustomization { public bool AllowSort { get; set; } = true; }
    public class OptionsSelection { public bool MultiSelect { get; set; } }
    public class OptionsView
    {
        public bool ColumnAutoWidth { get; set; } = true;
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowGroupedColumns { get; set; }
    }

    public class BandedGridView : ISupportInitialize
    {
        private GridControl grid;
        private readonly List<GridColumn> columns = new List<GridColumn>();

        public event RowCellCustomDrawEventHandler CustomDrawCell;
        public event CustomRowCellEditEventHandler CustomRowCellEdit;
        public event BaseContainerValidateEditorEventHandler ValidatingEditor;
        public event CancelEventHandler ShowingEditor;
        public event MouseEventHandler MouseDown;

        public GridBandCollection Bands { get; } = new GridBandCollection();
        public OptionsCustomization OptionsCustomization { get; } = new OptionsCustomization();
        public OptionsSelection OptionsSelection { get; } = new OptionsSelection();
        public OptionsView OptionsView { get; } = new OptionsView();
        public string Name { get; set; }
        public string GroupPanelText { get; set; }
        public int HorzScrollStep { get; set; }
        public ScrollVisibility HorzScrollVisibility { get; set; }
        public int ColumnPanelRowHeight { get; set; }
        public int RowHeight { get; set; } = 20;

        public void BeginInit() { }
        public void EndInit() { }

        public GridControl GridControl
        {
            get { return grid; }
            set
            {
                if (grid == value) return;
                grid = value;
                DataGridView t = grid.Table;
                t.CellValueNeeded += (s, e) => e.Value = Read(e.RowIndex, e.ColumnIndex);
                t.CellValuePushed += (s, e) => Write(e.RowIndex, e.ColumnIndex, e.Value);
                t.CellPainting += OnCellPainting;
                t.CellBeginEdit += OnCellBeginEdit;
                t.CellValidating += OnCellValidating;
                t.MouseDown += (s, e) => MouseDown?.Invoke(this, e);
            }
        }

        private int focusedRow = -1;

        /// <summary>
        /// The row of the current cell; it is kept while the grid is rebound (a list index), and
        /// setting it moves the current cell.
        /// </summary>
        public int FocusedRowHandle
        {
            get
            {
                DataGridViewCell cell = grid?.Table.CurrentCell;
                if (cell != null) focusedRow = cell.RowIndex;
                return focusedRow;
            }
            set
            {
                focusedRow = value;
                DataGridView t = grid.Table;
                if (value >= 0 && t.ColumnCount > 0 && t.RowCount > 0)
                    t.CurrentCell = t.Rows[Math.Min(value, t.RowCount - 1)].Cells[Math.Max(0, t.CurrentCell?.ColumnIndex ?? 0)];
            }
        }

        public GridColumn FocusedColumn
        {
            get
            {
                DataGridViewCell cell = grid?.Table.CurrentCell;
                return cell == null || cell.ColumnIndex >= columns.Count ? null : columns[cell.ColumnIndex];
            }
            set
            {
                int index = columns.IndexOf(value);
                DataGridView t = grid.Table;
                if (index >= 0 && t.RowCount > 0) t.CurrentCell = t.Rows[Math.Max(0, FocusedRowHandle)].Cells[index];
            }
        }

        public GridHitInfo CalcHitInfo(Point point)
        {
            DataGridView.HitTestInfo hit = grid.Table.HitTest(point.X, point.Y);
            var info = new GridHitInfo();
            if (hit.Type == DataGridViewHitTestType.Cell)
            {
                info.InRowCell = true;
                info.RowHandle = hit.RowIndex;
                info.Column = columns[hit.ColumnIndex];
            }
            return info;
        }

        public void InvalidateRow(int rowHandle)
        {
            if (grid != null && rowHandle >= 0 && rowHandle < grid.Table.RowCount) grid.Table.InvalidateRow(rowHandle);
        }

        internal void BuildColumns()
        {
            var now = new List<GridColumn>();
            foreach (GridBand band in Bands) now.AddRange(band.Columns);
            DataGridView t = grid.Table;
            t.RowTemplate.Height = RowHeight;
            if (now.Count == columns.Count && now.TrueForAll(c => columns.Contains(c))) return;
            columns.Clear();
            columns.AddRange(now);
            t.Columns.Clear();
            // Columns keep band order; VisibleIndex is ignored, so a column with VisibleIndex -1
            // still shows here, whereas the real grid hides it.
            foreach (GridColumn c in columns)
                t.Columns.Add(new DataGridViewTextBoxColumn { Name = c.FieldName, HeaderText = c.Caption, Width = Math.Max(c.Width, c.MinWidth), SortMode = DataGridViewColumnSortMode.NotSortable });
        }

        private object Row(int row) { IList rows = grid.Rows; return rows != null && row >= 0 && row < rows.Count ? rows[row] : null; }

        private PropertyInfo Property(object item, int column)
        {
            return item == null || column >= columns.Count ? null : item.GetType().GetProperty(columns[column].FieldName);
        }

        private object Read(int row, int column)
        {
            object item = Row(row);
            PropertyInfo p = Property(item, column);
            return p != null && p.CanRead ? p.GetValue(item) : null;
        }

        private void Write(int row, int column, object value)
        {
            object item = Row(row);
            PropertyInfo p = Property(item, column);
            if (p == null || !p.CanWrite) return;
            p.SetValue(item, Convert.ChangeType(value, p.PropertyType));
        }

        private void OnCellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (e.RowIndex < 0 || e.ColumnIndex < 0 || CustomDrawCell == null) return;
            var args = new RowCellCustomDrawEventArgs { RowHandle = e.RowIndex, Column = columns[e.ColumnIndex], Bounds = e.CellBounds, Graphics = e.Graphics };
            e.Paint(e.CellBounds, DataGridViewPaintParts.Background | DataGridViewPaintParts.Border);
            CustomDrawCell(this, args);
            if (args.Handled) e.Handled = true;
        }

        private void OnCellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            var edit = new CustomRowCellEditEventArgs { RowHandle = e.RowIndex, Column = columns[e.ColumnIndex] };
            // The RepositoryItem a handler assigns is never used; the cell always edits as a text
            // box, whereas the real grid opens that repository item's editor.
            CustomRowCellEdit?.Invoke(this, edit);
            var showing = new CancelEventArgs();
            ShowingEditor?.Invoke(this, showing);
            e.Cancel = showing.Cancel;
        }

        private void OnCellValidating(object sender, DataGridViewCellValidatingEventArgs e)
        {
            DataGridView t = grid.Table;
            if (!t.IsCurrentCellInEditMode || ValidatingEditor == null) return;
            if (Convert.ToString(e.FormattedValue) == Convert.ToString(Read(e.RowIndex, e.ColumnIndex))) return;
            var args = new BaseContainerValidateEditorEventArgs(e.FormattedValue);
            ValidatingEditor(this, args);
            if (!args.Valid)
            {
                if (args.ErrorText != "") MessageBox.Show(t, args.ErrorText);
                e.Cancel = true;
            }
        }
    }
}
