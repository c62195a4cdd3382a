// Stand-in for the cells, behaviour models and data models of SourceGrid2 (DevAge's grid, not
// served by any registry), plus AllowStringConversion from its companion SourceLibrary: only what
// the three fit dialogs use.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using SourceGrid2.BehaviorModels;
using SourceGrid2.DataModels;

namespace SourceGrid2.Cells
{
	public interface ICellVirtual
	{
		string GetDisplayText(Position position);
		object GetValue(Position position);
		void SetValue(Position position, object value);
		void StartEdit(Position position, object newStartEditValue);
	}

	public interface ICell : ICellVirtual
	{
		Grid Grid { get; }
		IList<IBehaviorModel> Behaviors { get; }
		DataModelBase DataModel { get; set; }
		string DisplayText { get; }
		object Value { get; }
		bool Focus();
	}
}

namespace SourceGrid2.Cells.Real
{
	/// <summary>A cell of one Grid; it knows the grid and position it was assigned to.</summary>
	public class Cell : ICell
	{
		internal int Row, Column;

		public Cell(object value)
		{
			Value = value;
		}

		/// <summary>A cell whose value is edited as text and converted to type.</summary>
		public Cell(object value, Type type) : this(value)
		{
			DataModel = new EditorTextBox(type);
		}

		public Grid Grid { get; private set; }
		public IList<IBehaviorModel> Behaviors { get; } = new List<IBehaviorModel>();
		public DataModelBase DataModel { get; set; }
		public Color BackColor { get; set; } = SystemColors.Window;
		public object Value { get; internal set; }
		public string DisplayText => Value == null ? "" : Value.ToString();

		internal bool Selectable => !Behaviors.OfType<Unselectable>().Any();

		internal void Bind(Grid grid, int row, int column)
		{
			Grid = grid;
			Row = row;
			Column = column;
		}

		internal void Raise(Action<CustomEvents> raise)
		{
			foreach (CustomEvents events in Behaviors.OfType<CustomEvents>().ToList())
				raise(events);
		}

		public string GetDisplayText(Position position) => DisplayText;

		public object GetValue(Position position) => Value;

		public void SetValue(Position position, object value)
		{
			Value = value;
			Grid?.Invalidate();
			Raise(b => b.OnValueChanged(new PositionEventArgs(position, this)));
		}

		public void StartEdit(Position position, object newStartEditValue)
		{
			Grid?.StartEdit(this, newStartEditValue);
		}

		public bool Focus() => Grid != null && Grid.SetFocusCell(this);
	}

	/// <summary>A header cell, drawn like a button; it never sorts.</summary>
	public class ColumnHeader : Cell
	{
		public ColumnHeader(string caption) : base(caption)
		{
		}

		public GridSortMode SortMode { get; set; }
	}
}

namespace SourceGrid2.BehaviorModels
{
	public interface IBehaviorModel
	{
	}

	/// <summary>Raises the events of every cell it was added to; the arguments name the cell.</summary>
	public class CustomEvents : IBehaviorModel
	{
		public event PositionEventHandler Click;
		public event PositionCancelEventHandler EditEnded;
		public event PositionEventHandler ValueChanged;
		public event PositionMouseEventHandler MouseDown;

		internal void OnClick(PositionEventArgs e) => Click?.Invoke(this, e);
		internal void OnEditEnded(PositionCancelEventArgs e) => EditEnded?.Invoke(this, e);
		internal void OnValueChanged(PositionEventArgs e) => ValueChanged?.Invoke(this, e);
		internal void OnMouseDown(PositionMouseEventArgs e) => MouseDown?.Invoke(this, e);
	}

	/// <summary>A cell with this behaviour takes no focus, selection or editing.</summary>
	public class Unselectable : IBehaviorModel
	{
	}
}

namespace SourceGrid2.DataModels
{
	/// <summary>How a cell's value is edited and when editing starts.</summary>
	public abstract class DataModelBase
	{
		protected DataModelBase(Type type)
		{
			ValueType = type;
		}

		internal Type ValueType { get; }
		public EditableMode EditableMode { get; set; } = EditableMode.Default;
		// SourceLibrary's ValidatorTypeConverter member; the values here are always the edited strings.
		public bool AllowStringConversion { get; set; } = true;

		internal object ToValue(string text) => Convert.ChangeType(text, ValueType);
	}

	internal class EditorTextBox : DataModelBase
	{
		public EditorTextBox(Type type) : base(type)
		{
		}
	}

	/// <summary>Edits with a drop-down list of the standard values; nothing else can be typed.</summary>
	public class EditorComboBox : DataModelBase
	{
		public EditorComboBox(Type type, ICollection standardValues, bool standardValuesExclusive) : base(type)
		{
			StandardValues = standardValues;
		}

		internal ICollection StandardValues { get; }
	}
}
