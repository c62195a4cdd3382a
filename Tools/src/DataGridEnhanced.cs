/*
 * Extends the grid so that a click on a row header switches to whole-row selection and a click on
 * a cell switches back to cell selection. It also lets already selected rows or columns be dragged
 * by their headers. A mouse press on a selected header records the source index and a small dead
 * zone, and leaving that zone with the left button held starts the drag. During the drag,
 * OnDragOver keeps the index under the pointer in DragDropCurrentIndex and repaints, so
 * OnCellPainting draws the insertion line. OnDragDrop then copies the row into the bound table at
 * the drop position, removes the original on a move, and sets DragDropCurrentIndex back to -1 to
 * stop the line.
 */
using System;
using System.Data;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Tools
{
	/// <summary>
	/// sub-class of the Microsoft DataGridView class providing enhanced
	/// functions such as intelligent selection modes, drag and drop of 
	/// rows and columns and drawing of drag and drop insertion
	/// </summary>
	public class DataGridEnhanced : DataGridView
	{

		/// <summary>
		/// Dead zone centred on the mouse-down point. Rectangle.Empty means no drag is armed, and
		/// OnMouseMove starts dragging only once the pointer leaves the zone.
		/// </summary>
		private Rectangle DragDropRectangle;
		/// <summary>
		/// Row or column index the drag began from, set in OnMouseDown and read when dragging
		/// starts and when dropping.
		/// </summary>
		private int DragDropSourceIndex;
		/// <summary>
		/// Index under the pointer during a drag, or -1 when no insertion line should be painted;
		/// OnDragOver sets it and OnCellPainting reads it.
		/// </summary>
		private int DragDropCurrentIndex = -1;
		/// <summary>
		/// Index at the drop point, found by HitTest in OnDragDrop.
		/// </summary>
		private int DragDropTargetIndex;
		/// <summary>
		/// Holds the dragged column while it is removed and re-inserted, then cleared to null.
		/// </summary>
		private DataGridViewColumn DragDropColumn;
		/// <summary>
		/// Cell values of the dragged column, saved before removal and written back into the
		/// inserted column.
		/// </summary>
		private object[] DragDropColumnCellValue;

		/// <summary>
		/// 0 marks a column drag and 1 a row drag; every drag method branches on this and ignores
		/// other values.
		/// </summary>
		private int DragDropType = 1;
		/// <summary>
		/// Taken from the BindingSource behind DataSource at drop time; only its first table is
		/// edited.
		/// </summary>
		private DataSet dataSetSource = null;
		/// <summary>
		/// Width and colour of the row insertion line, exposed through the two properties below.
		/// </summary>
		private int selectedBorderWidth = 2;
		private Color selectedBorderColor = Color.Red;

		/// <summary>
		/// width of border drawn around row during drag and drop (pixels)
		/// </summary>
		[DefaultValue(2)]
		[Description("width of border when selected during drag and drop")]
		[Category("Appearance")]
		public int SelectedBorderWidth
		{
			get
			{
				return selectedBorderWidth;
			}
			set
			{
				selectedBorderWidth = value;
			}
		}

		/// <summary>
		/// color of border drawn around row during drag and drop (any color)
		/// </summary>
		[DefaultValue(typeof(Color), "Color.Red")]
		[Category("Appearance")]
		[Description("width of border when selected during drag and drop")]
		public Color SelectedBorderColor
		{
			get
			{
				return selectedBorderColor;
			}
			set
			{
				selectedBorderColor = value;
			}
		}

		/// <summary>
		/// constructor
		/// </summary>
		public DataGridEnhanced()
		{
			// NB : these 3 lines cause OnColumnAdded to 
			// be fired for each column created
			AllowUserToResizeRows = false;
			SelectionMode = DataGridViewSelectionMode.CellSelect;
			AllowUserToOrderColumns = false;
			// Without AllowDrop the control receives no drag-over or drop calls, and each drag
			// method here also checks it first.
			this.AllowDrop=true;

		}

		/// <summary>
		/// occurs before a column is added - sort mode set to 
		/// programmatic so columns cannot display sort menu ;
		/// </summary>
		/// <param name="e"></param>
		protected override void OnColumnAdded (DataGridViewColumnEventArgs e)
		{
			// With Programmatic sorting, a header click no longer sorts the rows by itself, so
			// pressing a header to start a column drag does not also reorder the data.
			e.Column.SortMode = DataGridViewColumnSortMode.Programmatic;
			base.OnColumnAdded(e);
		}

		/// <summary>
		/// occurs post row header mouse click event 
		/// user header to detect selection mode and 
		/// change accordinagly
		/// </summary>
		protected override void OnRowHeaderMouseClick (DataGridViewCellMouseEventArgs e)
		{
			if(e.RowIndex>-1)
			{
				if(e.Button==MouseButtons.Left)
				{
					// A click on a row header while already in RowHeaderSelect is passed straight
					// to the base handler.
					if(SelectionMode!=DataGridViewSelectionMode.RowHeaderSelect)
					{
						SelectionMode = DataGridViewSelectionMode.RowHeaderSelect;
						// need to select row else not visible
						Rows[e.RowIndex].Selected=true;
						// Column 0 is used so the current cell lands at the start of the clicked
						// row.
						CurrentCell=this[0,e.RowIndex];
					}
				}
				else if(e.Button==MouseButtons.Right)
				{
					// select the right clicked row
					// first force selection mode to RowHeaderSelect
					// else right clicking a row then right clicking 
					// a cell would result in cell selection even 
					// though selection mode is RowHeaderSelect
					if(SelectionMode!=DataGridViewSelectionMode.RowHeaderSelect)
					{
						SelectionMode = DataGridViewSelectionMode.RowHeaderSelect;
					}

					// if right clicked row already selected 
					// do not change row selection since
					// multiple rows can be selected and user
					// will typically select many then right click
					// to display a context menu
					// if however only single row already selected 
					// then change selection to show user
					// which row right clicked is selected
					if(SelectedRows.Count>1)	
					{
						// already at least 1 row selected
						// as RowHeaderSelect enabled already
						// so leave alone
					}
					else
					{
						// Example: with one row selected and another row right-clicked, the old
						// selection is cleared and only the clicked row ends up selected; with
						// three rows selected, a right-click keeps all three.
						ClearSelection();
						Rows[e.RowIndex].Selected=true;
						CurrentCell=this[0,e.RowIndex];
					}
				}
			}
			// The base is called after the selection changes, so RowHeaderMouseClick subscribers
			// see the row already selected.
			base.OnRowHeaderMouseClick (e);
		}

		/// <summary>
		/// occurs post cell mouse click event 
		/// user header to detect selection mode and 
		/// change accordinagly
		/// </summary>
		protected override void OnCellMouseClick (DataGridViewCellMouseEventArgs e)
		{
			if(e.RowIndex>-1 && e.ColumnIndex>-1)
			{
				// only bother with cells, not header cells
				if(e.Button==MouseButtons.Left)
				{
					// left clicked a normal cell
					// if not in CellSelect mode switch to it
					if(SelectionMode!=DataGridViewSelectionMode.CellSelect)
					{
						SelectionMode = DataGridViewSelectionMode.CellSelect;
					}
				}
				else if(e.Button==MouseButtons.Right)
				{
					// right clicked a normal cell
					// switch to CellSelect mode and set selection
					// appropriately. dont change if more than one
					// cell already selected
					if(SelectionMode!=DataGridViewSelectionMode.CellSelect)
					{
						SelectionMode = DataGridViewSelectionMode.CellSelect;
					}
					// A count of one or zero is treated as no deliberate selection, so the
					// right-clicked cell replaces it.
					if(SelectedCells.Count>1)
					{
						// do not change current selection
					}
					else
					{
						// select right clicked cell
						ClearSelection();
						this[e.ColumnIndex,e.RowIndex].Selected=true;
						CurrentCell=this[e.ColumnIndex,e.RowIndex];
					}
				}
			}

			// As with row headers, the base runs last, so CellMouseClick subscribers see the
			// updated selection mode.
			base.OnCellMouseClick (e);
		}

		/// <summary>
		/// occurs post user mouse down - used to setup 
		/// for drag and drop if clicked on row/ column
		/// header
		/// </summary>
		protected override void OnMouseDown (MouseEventArgs e)
		{
			// store the coordinates for a double drag size and the 
			// which row/ column selected for drag and drop
			if(this.AllowDrop)
			{
				// Column -1 with a valid row means the press hit a row header. This check runs
				// before base.OnMouseDown, so the row must already be selected by an earlier click
				// for a drag to be armed.
				if((HitTest(e.X,e.Y).ColumnIndex==-1 && 
					HitTest(e.X,e.Y).RowIndex>-1))
				{
					// HeaderCell of row clicked so set up for drag and drop
					
					// check row clicked is selected row then 
					// set up for drag and drop
					if(Rows[HitTest(e.X, e.Y).RowIndex].Selected)
					{
						DragDropType=1;
						// leave room for the possibility of double-clicking to trigger dragging
						Size dragSize = SystemInformation.DragSize; 
						// If DragSize is 4 by 4 and the press is at (100, 50), the zone spans (98,
						// 48) to (102, 52), and the drag starts once the pointer leaves it.
						DragDropRectangle =new Rectangle(new Point(e.X - (dragSize.Width/2),e.Y - (dragSize.Height/2)),dragSize);

						DragDropSourceIndex=HitTest(e.X,e.Y).RowIndex;
					}
					else
					{
						// mouse down over non selected row, dont 
						// setup for a drag and drop
						DragDropRectangle=Rectangle.Empty;
					}
				}
				else if (HitTest(e.X,e.Y).ColumnIndex>-1 
					&& HitTest(e.X,e.Y).RowIndex==-1)
				{
					// cell header
					// check row clicked is selected row then 
					// set up for drag and drop
					if(Columns[HitTest(e.X,e.Y).ColumnIndex].Selected)
					{
						// A press on a selected column header arms a column drag with the same
						// dead zone as rows.
						DragDropType=0;
						DragDropSourceIndex=HitTest(e.X,e.Y).ColumnIndex;

						// leave room for the possibility of double-clicking to trigger dragging
						Size dragSize = SystemInformation.DragSize; 
						DragDropRectangle =new Rectangle(new Point(e.X - (dragSize.Width/2),e.Y - (dragSize.Height/2)),dragSize);

					}
					else
					{
						// mouse down over non selected row, dont 
						// setup for a drag and drop
						DragDropRectangle=Rectangle.Empty;
					}
				}
				else
				{
					// not a valid drag and drop source such as cell itself
					DragDropRectangle=Rectangle.Empty;
				}
			}
			else
			{
				// drag drop disabled 
				DragDropRectangle=Rectangle.Empty;
			}
			base.OnMouseDown (e);
		}

		/// <summary>
		/// occurs post user mouse move - used to kick off drag and drop
		/// </summary>
		protected override void OnMouseMove (MouseEventArgs e)
		{
			if(this.AllowDrop)
			{
				// Only a left-button move can start a drag; the dead zone keeps small jitter
				// during a click from counting as a drag.
				if ((e.Button & MouseButtons.Left) == MouseButtons.Left)
				{
					// mouse left down, check for dragdrop 
					if ((DragDropRectangle!= Rectangle.Empty) && !DragDropRectangle.Contains(e.X,e.Y))
					{
						// DoDragDrop does not return until the drop finishes or is cancelled, so
						// OnDragOver and OnDragDrop run while this call is still active.
						DragDropEffects ddreturn;
						// begin dragging row or column depending on mouse 
						// down header selected
						if(DragDropType==0)
						{
							ddreturn = this.DoDragDrop(
								Columns[DragDropSourceIndex],DragDropEffects.Move);
						}
						else if(DragDropType==1)
						{
							// Columns may only be moved, while rows may be moved or copied; the
							// row object itself is the drag data that OnDragDrop reads back.
							ddreturn = this.DoDragDrop(
								Rows[DragDropSourceIndex], DragDropEffects.Copy | DragDropEffects.Move);
							DragDropCurrentIndex=-1;
							this.Invalidate();
						}
					}
				}
			}
			base.OnMouseMove (e);
		}

		/// <summary>
		/// occurs post user drag an drop mouse over - used to show where dragdrop
		/// will occur
		/// </summary>
		protected override void OnDragOver (DragEventArgs e)
		{
			if(this.AllowDrop)
			{
				// Bit 8 of KeyState is the Ctrl key, so holding Ctrl while dragging turns a move
				// into a copy.
				if ((e.KeyState & 8) == 8)
					e.Effect = DragDropEffects.Copy; 
				else  //test for control key pressed
					e.Effect = DragDropEffects.Move;
							
				// Data that is not a grid row, such as a dragged column, is held to Move, the only
				// effect a column drag offers.
				if (e.Data.GetDataPresent(typeof(DataGridViewRow)) == false)
                    e.Effect = DragDropEffects.Move;

				int intCurrent;
				// note since columnsheader and rowheaders inside datagridview
				// coords provided by httt are wrt screen, need to transform 
				// to wrt datagridview using PointToClient
				if(DragDropType==0)
				{
					// if cursor position different from current draw position
					// change and redraw
					intCurrent = HitTest(
						(PointToClient(new Point(e.X,e.Y))).X,
						(PointToClient(new Point(e.X,e.Y))).Y).ColumnIndex;

					// Repainting only when the index changes avoids invalidating the whole grid on
					// every drag-over event; HitTest gives -1 outside cells, which hides the line.
					if(DragDropCurrentIndex!=intCurrent)
					{
						DragDropCurrentIndex=intCurrent;
						this.Invalidate();				
					}
				}
				else if(DragDropType==1)
				{
					// if cursor position different from current draw position
					// change and redraw
					intCurrent=HitTest(
						(PointToClient(new Point(e.X,e.Y))).X,
						(PointToClient(new Point(e.X,e.Y))).Y).RowIndex;

					if(DragDropCurrentIndex!=intCurrent)
					{
						DragDropCurrentIndex=intCurrent;
						this.Invalidate();				
					}
				}
			}
			base.OnDragOver (e);
		}

		/// <summary>
		/// occurs post user mouse dragdrop - used to perfrom drag drop 
		/// for columns and rows, only allowed if whole rows or columns
		/// selected, not individual cells; single or multiple rows/ columns
		/// </summary>
		protected override void OnDragDrop (DragEventArgs drgevent)
		{
			// only supporting column header selection and row header
			// selection drag and drop
			// find column location in collection where dropped
			if(drgevent.Data.GetDataPresent(typeof(DataGridViewRow))
				|| (DragDropType==0 && drgevent.Data.GetDataPresent(Columns[DragDropSourceIndex].GetType())))
			{
				if(this.AllowDrop)
				{
					// A drop with neither Copy nor Move as its effect leaves the grid unchanged.
					if(drgevent.Effect==DragDropEffects.Move || drgevent.Effect==DragDropEffects.Copy )
					{
						// valid deop of row or column within 
						// datagridview control
						Point p = this.PointToClient(
							new Point(drgevent.X,drgevent.Y));

						// only supporting drag and drop if complete columns
						// or rows selected, not just cell selections
						if(DragDropType==0)
						{
							// Target column at the drop point, in client coordinates converted
							// from the screen position.
							DragDropTargetIndex = HitTest(p.X,p.Y).ColumnIndex;
							// test for valid target, not beyond bounds of control
							// and not the very
							// last column in the list as cannot have blank last 
							// column
							if(DragDropTargetIndex>-1 
								&& DragDropCurrentIndex<(ColumnCount-1))
							{
								// stop drawing
								DragDropCurrentIndex=-1;

								// remove source column from column collection
								DragDropColumn = Columns[DragDropSourceIndex];
								DragDropColumnCellValue = new object[RowCount];
								// copy row values from cell values from source row
								// before removal
								for(int loop=0; loop<RowCount; loop++)
								{
									// Null cell values are skipped, leaving those array slots null
									// so the restore loop skips them too.
									if(Rows[loop].Cells[DragDropSourceIndex].Value!=null)
									{
										DragDropColumnCellValue[loop]=
											Rows[loop].Cells[DragDropSourceIndex].Value;
									}
								}

								//if row moved remove from view				
								if(drgevent.Effect==DragDropEffects.Move)
									Columns.RemoveAt(DragDropSourceIndex);
								
								// The replacement column is built from the source column's cell
								// template, and the original header cell is reused so the header
								// text carries over.
								Columns.Insert(DragDropTargetIndex,
									new DataGridViewColumn(DragDropColumn.CellTemplate));
									Columns[DragDropTargetIndex].HeaderCell=
										DragDropColumn.HeaderCell;
									Columns[DragDropTargetIndex].Selected=true;
								CurrentCell=this[DragDropTargetIndex,0];
								for(int loop=0; loop<RowCount; loop++)
									if(DragDropColumnCellValue[loop]!=null)
									{
										Rows[loop].Cells[DragDropTargetIndex].Value=
											DragDropColumnCellValue[loop];
									}
								// The holders are cleared so the removed column and its values are
								// not kept after the drop.
								DragDropColumnCellValue=null;
								DragDropColumn=null;
							}
						}
						else if(DragDropType==1)
						{
							// Target row at the drop point; the line drawn during the drag sat on
							// the top edge of this row.
							DragDropTargetIndex = HitTest(p.X,p.Y).RowIndex;
							// test for valid target, not beyond bounds of control
							// and not the very
							// last row in the list as cannot have blank last 
							// row
							if(DragDropTargetIndex>-1 
								&& DragDropCurrentIndex<RowCount)
							{
								// stop drawing
								DragDropCurrentIndex=-1;

								// The dragged row comes from the drag data rather than from
								// DragDropSourceIndex.
								DataGridViewRow sourceRow = drgevent.Data.GetData(typeof(DataGridViewRow)) as DataGridViewRow;
								// Requires a bound grid: DataBoundItem must be a DataRowView, and
								// DataSource a BindingSource over a DataSet.
								DataRow sourceDatarow = ((DataRowView)sourceRow.DataBoundItem).Row;
								dataSetSource = (DataSet)(((BindingSource)this.DataSource).DataSource); 
								// A fresh row of the first table is filled field by field from the
								// source row's ItemArray, so both rows hold the same values but
								// are separate rows.
								DataRow newDatarow = dataSetSource.Tables[0].NewRow();
								if (dataSetSource != null)
								{
									int ptr=0;

									foreach (object o in sourceDatarow.ItemArray)
									{
										newDatarow[ptr++] = o;
									}
								}
								// InsertAt puts the copy at the drop index and pushes the row
								// already there down, which matches the line drawn above that row.
								if (dataSetSource != null)
									dataSetSource.Tables[0].Rows.InsertAt(newDatarow, DragDropTargetIndex);
								else
									Rows.Insert(DragDropTargetIndex, sourceRow);

								//if row moved remove from view				
								if(drgevent.Effect==DragDropEffects.Move)
								{
									if (dataSetSource != null)
									{
										// The original is removed by reference, so its shifted
										// position after the insert does not matter. For example,
										// moving row 5 to index 2 inserts the copy at 2, the
										// original becomes row 6, and that DataRow is removed.
										dataSetSource.Tables[0].Rows.Remove(sourceDatarow);
									}
								else
										Rows.RemoveAt(DragDropSourceIndex);
									if (DragDropSourceIndex < DragDropTargetIndex)
										DragDropTargetIndex--;
								}
								// select the moved row and set focus to it so don't 
								// lose user line of sight
								Rows[DragDropTargetIndex].Selected=true;
								// Selecting the row at the drop index and making its first cell
								// current keeps the moved row in the user's view.
								CurrentCell=this[0,DragDropTargetIndex];
							}
						}
					}
				}
			}
			else
			{
				// not executing a valid drag and drop source within control
				// abort display of target and exit
				DragDropCurrentIndex=-1;
				// Repaint after clearing the index so any insertion line is erased.
				this.Invalidate();
				
			}
			base.OnDragDrop (drgevent);
		}

		/// <summary>
		/// routine runs for each cell in response to invalidate forcing
		/// individual cells to be repainted
		/// </summary>
		protected override void OnCellPainting(DataGridViewCellPaintingEventArgs e)
		{
			// below code only applied to the active drag and drop 
			// operations, invoked by the On drag drop method
			if(DragDropCurrentIndex>-1)
			{
				// Called once per cell, so the line across a row is built from each cell's own
				// segment.
				Pen selectedBorderPen;
				// each DataGridView cell under the cursor while dragging
				//check if we are over the header cells
				if(DragDropType==0)
				{
					if(e.ColumnIndex==DragDropCurrentIndex 
						&& DragDropCurrentIndex<(ColumnCount-1))
					{
						// draw line on RHS of cell header to 
						// show where will be dropped
						// cannot be last column

						// note current cell bounds 
						// refers to cell below the mouse
						selectedBorderPen = new Pen(Color.Red, 1);


						// Drawn one pixel left of the cell, on the border with the previous
						// column, with a fixed 1-pixel pen.
						e.Graphics.DrawLine(selectedBorderPen,
							e.CellBounds.Left - 1,
							e.CellBounds.Top,
							e.CellBounds.Left - 1,
							e.CellBounds.Bottom);
						selectedBorderPen.Dispose();

					}
				}
				// each DataGridView cell under the cursor while dragging
				else if(DragDropType==1)
				{
					// Only cells of the target row draw, never when the target is the last row,
					// and the line sits one pixel above the cell on the border with the row before
					// it.
					if(e.RowIndex==DragDropCurrentIndex 
						&& DragDropCurrentIndex<(RowCount-1))
					{
						// draw line on RHS of cell header to 
						// show where will be dropped
						// cannot be last row

						selectedBorderPen = new Pen(selectedBorderColor,
							selectedBorderWidth);

						// note current cell bounds 
						// refers to cell below the mouse
						e.Graphics.DrawLine(selectedBorderPen,
							new Point(e.CellBounds.Left,e.CellBounds.Top - 1),
							new Point(e.CellBounds.Right,e.CellBounds.Top - 1));
						selectedBorderPen.Dispose();
					}
				}
			}

			// Base painting runs after the line is drawn and raises CellPainting for any
			// subscribers.
			base.OnCellPainting (e);
		}
	}
}
