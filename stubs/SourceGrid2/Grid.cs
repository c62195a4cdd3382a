// Stand-in for SourceGrid2 (DevAge's grid control, not served by any registry): the grid, its
// selection, positions and event arguments, only as far as the three fit dialogs use them.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using SourceGrid2.Cells;
using SourceGrid2.Cells.Real;
using SourceGrid2.DataModels;
using ColumnHeader = SourceGrid2.Cells.Real.ColumnHeader;

namespace SourceGrid2
{
	[Flags]
	public enum FocusStyle { None = 0, RemoveFocusCellOnLeave = 1, RemoveSelectionOnLeave = 2 }

	public enum ContextMenuStyle { None = 0 }

	[Flags]
	public enum GridSpecialKeys
	{
		Ctrl_C = 1, Ctrl_V = 2, Ctrl_X = 4, Delete = 8, Arrows = 16, Tab = 32, PageDownUp = 64, Enter = 128, Escape = 256,
		Default = 511
	}

	public enum GridSelectionMode { Cell = 0, Column = 2 }

	public enum GridSortMode { None = 0 }

	[Flags]
	public enum EditableMode { None = 0, DoubleClick = 1, F2Key = 2, AnyKey = 8, Focus = 16, Default = DoubleClick | F2Key | AnyKey }

	public struct Position
	{
		public Position(int row, int column)
		{
			Row = row;
			Column = column;
		}

		public int Row { get; }
		public int Column { get; }
	}

	public struct Range
	{
		public Range(int startRow, int startCol, int endRow, int endCol)
		{
			Start = new Position(startRow, startCol);
			End = new Position(endRow, endCol);
		}

		public Position Start { get; }
		public Position End { get; }
	}

	public delegate void PositionEventHandler(object sender, PositionEventArgs e);
	public delegate void PositionCancelEventHandler(object sender, PositionCancelEventArgs e);
	public delegate void PositionMouseEventHandler(object sender, PositionMouseEventArgs e);

	public class PositionEventArgs : EventArgs
	{
		public PositionEventArgs(Position position, ICellVirtual cell)
		{
			Position = position;
			Cell = cell;
		}

		public Position Position { get; }
		public ICellVirtual Cell { get; }
		/// <summary>The grid the cell belongs to now; Nothing once the cell was removed.</summary>
		public Grid Grid => (Cell as ICell)?.Grid;
	}

	public class PositionCancelEventArgs : PositionEventArgs
	{
		public PositionCancelEventArgs(Position position, ICellVirtual cell) : base(position, cell)
		{
		}

		public bool Cancel { get; set; }
	}

	public class PositionMouseEventArgs : PositionEventArgs
	{
		public PositionMouseEventArgs(Position position, ICellVirtual cell, MouseEventArgs mouseEventArgs) : base(position, cell)
		{
			MouseEventArgs = mouseEventArgs;
		}

		public MouseEventArgs MouseEventArgs { get; }
	}

	public class ColumnInfo
	{
		private readonly Grid _grid;
		private bool _select;

		internal ColumnInfo(Grid grid, int index)
		{
			_grid = grid;
			Index = index;
		}

		public int Index { get; }
		internal int Width { get; set; } = 80;

		/// <summary>True while the whole column is selected.</summary>
		public bool Select
		{
			get { return _select; }
			set { _select = value; _grid.Invalidate(); }
		}
	}

	public class RowInfo
	{
		internal int Height { get; set; } = 20;
	}

	/// <summary>Column selection, kept as the Select flag of each ColumnInfo.</summary>
	public class Selection
	{
		private readonly Grid _grid;

		internal Selection(Grid grid)
		{
			_grid = grid;
		}

		public GridSelectionMode SelectionMode { get; set; }
		public bool EnableMultiSelection { get; set; }

		public ColumnInfo[] SelectedColumns => _grid.Columns.Where(c => c.Select).ToArray();

		public void Clear()
		{
			foreach (ColumnInfo column in _grid.Columns)
				column.Select = false;
		}

		/// <summary>Selects the columns of the range that exist in the grid.</summary>
		public void AddRange(Range range)
		{
			// Only whole columns are marked here, whatever rows the range names and whatever
			// SelectionMode is; SourceGrid2's own selection keeps ranges of cells.
			for (int c = range.Start.Column; c <= range.End.Column && c < _grid.ColumnsCount; c++)
				_grid.Columns[c].Select = true;
		}
	}

	/// <summary>
	/// A sparse table of cells drawn by the control itself. Cells are edited in place by a TextBox,
	/// or a drop-down list for an EditorComboBox; a commit sets the value (ValueChanged) and then
	/// raises EditEnded. Event handlers may rebuild the grid: nothing of a replaced cell is used
	/// after its events.
	/// </summary>
	public class Grid : Panel
	{
		private Cell[,] _cells = new Cell[0, 0];
		private readonly List<ColumnInfo> _columns = new List<ColumnInfo>();
		private readonly List<RowInfo> _rows = new List<RowInfo>();
		private Cell _focusCell;
		private Cell _downCell;
		private int _anchorColumn;
		private Cell _editCell;
		private Control _editor;
		private TextBox _textEditor;
		private ComboBox _comboEditor;

		public Grid()
		{
			SetStyle(ControlStyles.Selectable | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint |
				ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
			TabStop = true;
			AutoScroll = true;
			BackColor = SystemColors.Window;
			Selection = new Selection(this);
		}

		public int AutoSizeMinHeight { get; set; } = 10;
		public int AutoSizeMinWidth { get; set; } = 10;
		/// <summary>
		/// Nothing in this stub reads AutoStretchColumnsToFitWidth, AutoStretchRowsToFitHeight,
		/// ContextMenuStyle, CustomSort, GridToolTipActive or SpecialKeys: they are only stored. In
		/// SourceGrid2 they change how columns and rows fill the control, sorting, tool tips and
		/// key handling.
		/// </summary>
		public bool AutoStretchColumnsToFitWidth { get; set; }
		public bool AutoStretchRowsToFitHeight { get; set; }
		public ContextMenuStyle ContextMenuStyle { get; set; }
		public bool CustomSort { get; set; }
		public FocusStyle FocusStyle { get; set; }
		public bool GridToolTipActive { get; set; }
		public GridSpecialKeys SpecialKeys { get; set; }

		public Selection Selection { get; }
		public ReadOnlyCollection<ColumnInfo> Columns => _columns.AsReadOnly();
		public ReadOnlyCollection<RowInfo> Rows => _rows.AsReadOnly();

		public int RowsCount
		{
			get { return _rows.Count; }
			set { Redim(value, ColumnsCount); }
		}

		public int ColumnsCount
		{
			get { return _columns.Count; }
			set { Redim(RowsCount, value); }
		}

		/// <summary>The cell at a position, Nothing where there is none.</summary>
		public ICell this[int row, int column]
		{
			get { return _cells[row, column]; }
			set
			{
				Cell old = _cells[row, column];
				if (old != null)
					Remove(old);
				Cell cell = (Cell)value;
				_cells[row, column] = cell;
				cell?.Bind(this, row, column);
				Invalidate();
			}
		}

		/// <summary>Resizes the table; cells that still fit stay, the others are dropped.</summary>
		public void Redim(int rows, int columns)
		{
			Cell[,] old = _cells;
			_cells = new Cell[rows, columns];
			for (int r = 0; r < old.GetLength(0); r++)
				for (int c = 0; c < old.GetLength(1); c++)
					if (r < rows && c < columns)
						_cells[r, c] = old[r, c];
					else if (old[r, c] != null)
						Remove(old[r, c]);
			while (_rows.Count > rows)
				_rows.RemoveAt(_rows.Count - 1);
			while (_rows.Count < rows)
				_rows.Add(new RowInfo());
			while (_columns.Count > columns)
				_columns.RemoveAt(_columns.Count - 1);
			while (_columns.Count < columns)
				_columns.Add(new ColumnInfo(this, _columns.Count));
			UpdateScrollSize();
		}

		/// <summary>Fits every column to its widest text and every row to its tallest.</summary>
		public void AutoSizeAll()
		{
			for (int c = 0; c < ColumnsCount; c++)
			{
				int width = AutoSizeMinWidth;
				for (int r = 0; r < RowsCount; r++)
					if (_cells[r, c] != null)
						width = Math.Max(width, TextWidth(_cells[r, c]));
				_columns[c].Width = width;
			}
			for (int r = 0; r < RowsCount; r++)
				_rows[r].Height = Math.Max(AutoSizeMinHeight, Font.Height + 8);
			UpdateScrollSize();
		}

		private int TextWidth(Cell cell)
		{
			int width = TextRenderer.MeasureText(cell.DisplayText, Font).Width;
			if (cell.DataModel is EditorComboBox combo)
				foreach (object value in combo.StandardValues)
					width = Math.Max(width, TextRenderer.MeasureText(value.ToString(), Font).Width + SystemInformation.VerticalScrollBarWidth);
			return width + 10;
		}

		private void Remove(Cell cell)
		{
			if (cell == _editCell)
				EndEdit(true);
			if (cell == _focusCell)
				_focusCell = null;
			cell.Bind(null, -1, -1);
		}

		private void UpdateScrollSize()
		{
			AutoScrollMinSize = new Size(_columns.Sum(c => c.Width), _rows.Sum(r => r.Height));
			Invalidate();
		}

		private Rectangle CellBounds(int row, int column)
		{
			return new Rectangle(AutoScrollPosition.X + _columns.Take(column).Sum(c => c.Width),
				AutoScrollPosition.Y + _rows.Take(row).Sum(r => r.Height), _columns[column].Width, _rows[row].Height);
		}

		private bool HitTest(Point point, out int row, out int column)
		{
			row = column = -1;
			for (int r = 0; r < RowsCount && row < 0; r++)
				for (int c = 0; c < ColumnsCount; c++)
					if (CellBounds(r, c).Contains(point))
					{
						row = r;
						column = c;
						break;
					}
			return row >= 0;
		}

		protected override void OnScroll(ScrollEventArgs se)
		{
			base.OnScroll(se);
			Invalidate();
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			for (int r = 0; r < RowsCount; r++)
				for (int c = 0; c < ColumnsCount; c++)
				{
					Rectangle bounds = CellBounds(r, c);
					if (!bounds.IntersectsWith(e.ClipRectangle))
						continue;
					Cell cell = _cells[r, c];
					Color fore = ForeColor;
					if (cell is ColumnHeader)
						ControlPaint.DrawButton(e.Graphics, bounds, ButtonState.Normal);
					else
					{
						Color back = cell == null ? BackColor : cell.BackColor;
						if (_columns[c].Select)
						{
							back = SystemColors.Highlight;
							fore = SystemColors.HighlightText;
						}
						using (Brush brush = new SolidBrush(back))
							e.Graphics.FillRectangle(brush, bounds);
						ControlPaint.DrawBorder(e.Graphics, new Rectangle(bounds.X - 1, bounds.Y - 1, bounds.Width + 1, bounds.Height + 1),
							SystemColors.ControlDark, ButtonBorderStyle.Solid);
					}
					if (cell != null)
						TextRenderer.DrawText(e.Graphics, cell.DisplayText, Font, Rectangle.Inflate(bounds, -3, 0), fore,
							TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis | TextFormatFlags.SingleLine);
					if (cell != null && cell == _focusCell)
						using (Pen pen = new Pen(SystemColors.Highlight, 2))
							e.Graphics.DrawRectangle(pen, bounds.X + 1, bounds.Y + 1, bounds.Width - 3, bounds.Height - 3);
				}
		}

		/// <summary>
		/// Selects columns (in column mode), raises MouseDown and makes the cell the focus cell;
		/// the mouse-up on the same cell raises Click.
		/// </summary>
		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);
			// Takes the focus first, so an open editor commits (and its handlers run) before the hit.
			Focus();
			_downCell = null;
			if (!HitTest(e.Location, out int row, out int column))
				return;
			Cell cell = _cells[row, column];
			if (Selection.SelectionMode == GridSelectionMode.Column && e.Button == MouseButtons.Left && (cell == null || cell.Selectable))
				SelectColumnByClick(column);
			if (cell == null)
				return;
			_downCell = cell;
			cell.Raise(b => b.OnMouseDown(new PositionMouseEventArgs(new Position(row, column), cell, e)));
			if (cell.Grid == this && !(cell is ColumnHeader))
				SetFocusCell(cell);
		}

		private void SelectColumnByClick(int column)
		{
			Keys modifiers = Selection.EnableMultiSelection ? ModifierKeys : Keys.None;
			if ((modifiers & Keys.Shift) == Keys.Shift)
			{
				if ((modifiers & Keys.Control) != Keys.Control)
					Selection.Clear();
				for (int c = Math.Min(_anchorColumn, column); c <= Math.Max(_anchorColumn, column); c++)
					_columns[c].Select = true;
			}
			else if ((modifiers & Keys.Control) == Keys.Control)
				_columns[column].Select = !_columns[column].Select;
			else
			{
				Selection.Clear();
				_columns[column].Select = true;
			}
			_anchorColumn = column;
		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);
			Cell cell = _downCell;
			_downCell = null;
			if (cell != null && HitTest(e.Location, out int row, out int column) && _cells[row, column] == cell)
				cell.Raise(b => b.OnClick(new PositionEventArgs(new Position(row, column), cell)));
		}

		protected override void OnMouseDoubleClick(MouseEventArgs e)
		{
			base.OnMouseDoubleClick(e);
			if (_focusCell != null && HitTest(e.Location, out int row, out int column) && _cells[row, column] == _focusCell)
				StartEditBy(EditableMode.DoubleClick, _focusCell.Value);
		}

		/// <summary>
		/// Only F2 is handled here. Arrow, Tab and Ctrl+C/V/X keys, named in GridSpecialKeys,
		/// neither move the focus cell nor copy or paste in this stub, unlike SourceGrid2.
		/// </summary>
		protected override void OnKeyDown(KeyEventArgs e)
		{
			base.OnKeyDown(e);
			if (e.KeyCode == Keys.F2 && _focusCell != null)
				StartEditBy(EditableMode.F2Key, _focusCell.Value);
		}

		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			base.OnKeyPress(e);
			if (!char.IsControl(e.KeyChar) && _focusCell != null && _editCell == null)
			{
				StartEditBy(EditableMode.AnyKey, e.KeyChar.ToString());
				e.Handled = true;
			}
		}

		/// <summary>Enter commits and Escape cancels an open editor before the form sees them.</summary>
		protected override bool ProcessDialogKey(Keys keyData)
		{
			if (_editCell != null && (keyData == Keys.Enter || keyData == Keys.Escape))
			{
				EndEdit(keyData == Keys.Escape);
				return true;
			}
			return base.ProcessDialogKey(keyData);
		}

		protected override void OnLeave(EventArgs e)
		{
			EndEdit(false);
			if ((FocusStyle & FocusStyle.RemoveFocusCellOnLeave) != 0)
				_focusCell = null;
			if ((FocusStyle & FocusStyle.RemoveSelectionOnLeave) != 0)
				Selection.Clear();
			Invalidate();
			base.OnLeave(e);
		}

		internal bool SetFocusCell(Cell cell)
		{
			if (cell.Grid != this || !cell.Selectable)
				return false;
			if (cell != _focusCell)
			{
				EndEdit(false);
				_focusCell = cell;
				Invalidate();
				StartEditBy(EditableMode.Focus, cell.Value);
			}
			return true;
		}

		private void StartEditBy(EditableMode mode, object startValue)
		{
			if (_focusCell.DataModel != null && (_focusCell.DataModel.EditableMode & mode) == mode)
				StartEdit(_focusCell, startValue);
		}

		internal void StartEdit(Cell cell, object startValue)
		{
			EndEdit(false);
			if (cell.Grid != this || cell.DataModel == null || !cell.Selectable)
				return;
			_focusCell = cell;
			if (cell.DataModel is EditorComboBox combo)
			{
				if (_comboEditor == null)
				{
					_comboEditor = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Visible = false };
					_comboEditor.SelectionChangeCommitted += (s, e) => EndEdit(false);
					_comboEditor.LostFocus += (s, e) => EndEdit(false);
					Controls.Add(_comboEditor);
				}
				_comboEditor.Items.Clear();
				foreach (object value in combo.StandardValues)
					_comboEditor.Items.Add(value);
				_comboEditor.SelectedItem = Convert.ToString(startValue);
				_editor = _comboEditor;
			}
			else
			{
				if (_textEditor == null)
				{
					_textEditor = new TextBox { BorderStyle = BorderStyle.None, Visible = false };
					_textEditor.LostFocus += (s, e) => EndEdit(false);
					Controls.Add(_textEditor);
				}
				_textEditor.Text = Convert.ToString(startValue);
				_textEditor.SelectionStart = _textEditor.Text.Length;
				_editor = _textEditor;
			}
			_editCell = cell;
			Rectangle bounds = CellBounds(cell.Row, cell.Column);
			_editor.Bounds = Rectangle.Inflate(bounds, -2, -2);
			_editor.Visible = true;
			_editor.Focus();
		}

		/// <summary>
		/// Closes the editor. Unless cancelled, the text becomes the value (raising ValueChanged) and
		/// EditEnded is raised; a choice left unchanged in the list commits nothing. When an
		/// EditEnded handler cancels, the previous value comes back.
		/// </summary>
		private void EndEdit(bool cancel)
		{
			Cell cell = _editCell;
			if (cell == null)
				return;
			Control editor = _editor;
			_editCell = null;
			_editor = null;
			string text = editor == _comboEditor ? (string)_comboEditor.SelectedItem : editor.Text;
			if (editor.ContainsFocus)
				Focus();
			editor.Visible = false;
			Invalidate();
			if (cancel || text == null || (editor == _comboEditor && text == cell.DisplayText))
				return;
			object oldValue = cell.Value;
			Position position = new Position(cell.Row, cell.Column);
			cell.SetValue(position, cell.DataModel.ToValue(text));
			PositionCancelEventArgs args = new PositionCancelEventArgs(position, cell);
			cell.Raise(b => b.OnEditEnded(args));
			if (args.Cancel)
				cell.Value = oldValue;
		}
	}
}
