// Stand-in for Stampa.ReportDocument, the XML-template print engine behind ReportForm.vb (third-party,
// not served by any registry). It prints the template format that PrintTools.vb builds and edits:
// parameters/parameter[@name,@defaultValue]; section[@name] with, just before its content, an element
// whose value lists (by child index) the items stacked downward in that order; content holding
// textField, pictureBox and table elements at x, y, width, height (1/100 inch), Layout EveryPage or
// FirstPage. Each section starts a new page; table rows flow onto further pages.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace Stampa
{
	public class ReportDocument : PrintDocument
	{
		const int FlowGap = 8;

		readonly Hashtable _pictures = new Hashtable();
		readonly Hashtable _tables = new Hashtable();
		Hashtable _parameters = new Hashtable();
		XmlDocument _template;

		// The pages of the current print job, each a list of drawing steps; built on its first page.
		List<List<Action<Graphics>>> _pages;
		int _pageIndex;
		Graphics _measure;
		bool _printerText;
		int _top, _bottom;

		public void AddPicture(string name, Bitmap image) { _pictures[name] = image; }

		public void AddData(DataTable table) { _tables[table.TableName] = table; }

		public void SetParameters(Hashtable parameters) { _parameters = parameters; }

		public void setXML(XmlDocument template, string x) { _template = template; }

		public void ClearTables() { _tables.Clear(); }

		protected override void OnBeginPrint(PrintEventArgs e)
		{
			base.OnBeginPrint(e);
			_pages = null;
			_pageIndex = 0;
		}

		protected override void OnPrintPage(PrintPageEventArgs e)
		{
			base.OnPrintPage(e);
			_printerText = Type.GetType("Mono.Runtime") != null && !PrintController.IsPreview;
			if (_pages == null)
				LayOut(e.Graphics, e.MarginBounds);
			if (_pageIndex < _pages.Count)
				foreach (Action<Graphics> draw in _pages[_pageIndex])
					draw(e.Graphics);
			_pageIndex++;
			e.HasMorePages = _pageIndex < _pages.Count;
		}

		// Every text and picture of the report is drawn through these two.
		protected virtual void DrawText(Graphics g, string text, Font font, Brush brush, RectangleF bounds, StringFormat format)
		{
			if (!_printerText)
			{
				g.DrawString(text, font, brush, bounds, format);
				return;
			}
			// Mono (libgdiplus) draws text on a printer page 100/72 times too large and clips it where
			// the shapes would go: there the text is scaled back and clipped to its bounds by hand.
			GraphicsState state = g.Save();
			g.SetClip(bounds);
			g.ScaleTransform(0.72f, 0.72f);
			var noClip = (StringFormat)format.Clone();
			noClip.FormatFlags |= StringFormatFlags.NoClip;
			g.DrawString(text, font, brush, bounds, noClip);
			g.Restore(state);
		}

		protected virtual void DrawPicture(Graphics g, Image image, RectangleF bounds)
		{
			g.DrawImage(image, bounds);
		}

		void LayOut(Graphics g, Rectangle margins)
		{
			_pages = new List<List<Action<Graphics>>>();
			_measure = g;
			_top = margins.Top;
			_bottom = margins.Bottom;
			if (_template == null)
				return;
			foreach (XmlElement section in _template.SelectNodes("//section"))
			{
				XmlNode content = section.SelectSingleNode("content");
				if (content == null || content.SelectSingleNode("*") == null)
					continue;
				int first = _pages.Count;
				Page(first);

				var flow = new List<XmlElement>();
				string order = Attr(content.PreviousSibling, ".", "value");
				if (order != null)
					foreach (string index in order.Split(','))
						if (int.TryParse(index, out int i) && i < content.ChildNodes.Count
							&& content.ChildNodes[i] is XmlElement flowItem && !flow.Contains(flowItem))
							flow.Add(flowItem);

				var repeated = new List<XmlElement>();
				foreach (XmlNode node in content.ChildNodes)
				{
					if (!(node is XmlElement item) || flow.Contains(item))
						continue;
					int page = first, y = Int(Attr(item, ".", "y"), 0);
					Place(item, ref page, ref y, false);
					if (item.Name != "table" && Attr(item, ".", "Layout") == "EveryPage")
						repeated.Add(item);
				}

				int flowPage = first, flowY = 0;
				foreach (XmlElement item in flow)
				{
					if (flowPage == first)
						flowY = Math.Max(flowY, Int(Attr(item, ".", "y"), 0));
					Place(item, ref flowPage, ref flowY, true);
					flowY += FlowGap;
				}

				for (int p = first + 1; p < _pages.Count; p++)
					foreach (XmlElement item in repeated)
					{
						int page = p, y = Int(Attr(item, ".", "y"), 0);
						Place(item, ref page, ref y, false);
					}
			}
		}

		List<Action<Graphics>> Page(int index)
		{
			while (_pages.Count <= index)
				_pages.Add(new List<Action<Graphics>>());
			return _pages[index];
		}

		// Places one item at y on page and leaves both at the item's end. A stacked text or picture
		// that would pass the page bottom moves to the top of the next page.
		void Place(XmlElement item, ref int page, ref int y, bool stacked)
		{
			int x = Int(Attr(item, ".", "x"), 0);
			int width = Int(Attr(item, ".", "width"), 0);
			int height = Int(Attr(item, ".", "height"), 0);
			switch (item.Name)
			{
				case "table":
					PlaceTable(item, x, ref page, ref y);
					return;
				case "textField":
					string text = Fill(Attr(item, "text", "value") ?? "");
					Font font = ReadFont(item.SelectSingleNode("font"), FontStyle.Regular);
					int padding = Int(Attr(item, "textPadding", "value"), 0);
					SizeF size = _measure.MeasureString(text, font, Math.Max(1, width - 2 * padding));
					height = Math.Max(height, (int)Math.Ceiling(size.Height) + 2 * padding);
					MoveIfPastBottom(stacked, height, ref page, ref y);
					var box = new Rectangle(x, y, width, height);
					Color fore = ReadColor(item.SelectSingleNode("foregroundColor"), "color", Color.Black);
					Color back = ReadColor(item.SelectSingleNode("backgroundColor"), "color", Color.Transparent);
					int borderWidth = Int(Attr(item, "border", "width"), 0);
					Color border = ReadColor(item.SelectSingleNode("border"), "color", Color.Black);
					var format = new StringFormat
					{
						Alignment = Align(Attr(item, "text", "horAlignment")),
						LineAlignment = Align(Attr(item, "text", "verAlignment"))
					};
					Page(page).Add(g =>
					{
						using (var backBrush = new SolidBrush(back))
							g.FillRectangle(backBrush, box);
						using (var brush = new SolidBrush(fore))
							DrawText(g, text, font, brush, Rectangle.Inflate(box, -padding, -padding), format);
						if (borderWidth > 0)
							using (var pen = new Pen(border, borderWidth))
								g.DrawRectangle(pen, box);
					});
					break;
				case "pictureBox":
					MoveIfPastBottom(stacked, height, ref page, ref y);
					var picture = _pictures[Attr(item, ".", "name") ?? ""] as Image;
					RectangleF frame = new RectangleF(x, y, width, height);
					if (picture != null)
					{
						if (Attr(item, "stretch", "value") != "True")
							frame = Fit(picture, frame);
						Page(page).Add(g => DrawPicture(g, picture, frame));
					}
					break;
			}
			y += height;
		}

		void MoveIfPastBottom(bool stacked, int height, ref int page, ref int y)
		{
			if (stacked && y + height > _bottom && y > _top)
			{
				page++;
				y = _top;
			}
		}

		// A table draws its header and the rows of the DataTable named by dataSource, filtered and
		// sorted as dataRows says; rows that pass the page bottom go on the next page under a new header.
		void PlaceTable(XmlElement table, int x, ref int page, ref int y)
		{
			var data = _tables[Attr(table, ".", "dataSource") ?? ""] as DataTable;
			if (data == null)
				return;
			var view = new DataView(data, Attr(table, "dataRows/filterExpression", "value") ?? "",
				Attr(table, "dataRows/sortExpression", "value") ?? "", DataViewRowState.CurrentRows);
			XmlNodeList columns = table.SelectNodes("columns/column");
			int cellHeight = Int(Attr(table, ".", "cellHeight"), 18);
			bool showHeader = Attr(table, ".", "showHeader") != "False";
			Font headerFont = ReadFont(table.SelectSingleNode("header/font"), FontStyle.Bold);
			Color headerBack = ReadColor(table.SelectSingleNode("header"), "headerColor", Color.DarkGray);
			Color headerFore = ReadColor(table.SelectSingleNode("header"), "headerFontColor", Color.Black);
			XmlNode rows = table.SelectSingleNode("dataRows");
			Font dataFont = ReadFont(table.SelectSingleNode("dataRows/font"), FontStyle.Regular);
			Color dataFore = ReadColor(rows, "dataFontColor", Color.Black);
			Color dataBack = ReadColor(rows, "backgroundColor", Color.White);
			Color alternateBack = Attr(table, "dataRows/alternateBackColor", "value") == "True"
				? ReadColor(table.SelectSingleNode("dataRows/alternatingBackColor"), "color", dataBack) : dataBack;
			Color border = ReadColor(table.SelectSingleNode("border"), "color", Color.Black);

			bool needHeader = showHeader;
			for (int r = 0; r < view.Count; r++)
			{
				int needed = needHeader ? 2 * cellHeight : cellHeight;
				if (y + needed > _bottom && y > _top)
				{
					page++;
					y = _top;
					needHeader = showHeader;
				}
				if (needHeader)
				{
					PlaceRow(page, x, y, cellHeight, columns, null, headerFont, headerFore, headerBack, border);
					y += cellHeight;
					needHeader = false;
				}
				PlaceRow(page, x, y, cellHeight, columns, view[r].Row, dataFont, dataFore, r % 2 == 1 ? alternateBack : dataBack, border);
				y += cellHeight;
			}
		}

		// One table row; a null row is the header, showing the column labels.
		void PlaceRow(int page, int x, int y, int height, XmlNodeList columns, DataRow row,
			Font font, Color fore, Color back, Color border)
		{
			foreach (XmlElement column in columns)
			{
				var cell = new Rectangle(x, y, Int(column.GetAttribute("width"), 0), height);
				x += cell.Width;
				string name = column.GetAttribute("name");
				object value = row == null ? column.GetAttribute("label")
					: row.Table.Columns.Contains(name) ? row[name] : null;
				Image image = null;
				if (row != null && column.GetAttribute("FormatMask") == "Image" && value is byte[] bytes)
					image = Image.FromStream(new MemoryStream(bytes));
				string text = image == null ? Convert.ToString(value, CultureInfo.CurrentCulture) : null;
				var format = new StringFormat(StringFormatFlags.NoWrap)
				{
					Alignment = Align(column.GetAttribute("align")),
					LineAlignment = StringAlignment.Center,
					Trimming = StringTrimming.EllipsisCharacter
				};
				Page(page).Add(g =>
				{
					using (var backBrush = new SolidBrush(back))
						g.FillRectangle(backBrush, cell);
					if (image != null)
						DrawPicture(g, image, Fit(image, Rectangle.Inflate(cell, -2, -2)));
					else
						using (var brush = new SolidBrush(fore))
							DrawText(g, text, font, brush, Rectangle.Inflate(cell, -2, 0), format);
					using (var pen = new Pen(border))
						g.DrawRectangle(pen, cell);
				});
			}
		}

		// $P{name} takes the value given to SetParameters, else the template parameter's defaultValue.
		string Fill(string text)
		{
			return Regex.Replace(text, @"\$P\{(\w+)\}", m =>
			{
				object value = _parameters[m.Groups[1].Value];
				return value != null ? value.ToString()
					: Attr(_template, "//parameters/parameter[@name='" + m.Groups[1].Value + "']", "defaultValue") ?? "";
			});
		}

		static string Attr(XmlNode node, string path, string attribute)
		{
			return node?.SelectSingleNode(path)?.Attributes?[attribute]?.Value;
		}

		static int Int(string text, int fallback)
		{
			return int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out int value) ? value : fallback;
		}

		static Color ReadColor(XmlNode node, string attribute, Color fallback)
		{
			string name = Attr(node, ".", attribute);
			return string.IsNullOrEmpty(name) ? fallback : Color.FromName(name);
		}

		// font: family, size (CreateStampaTable writes Size), style, underline.
		static Font ReadFont(XmlNode font, FontStyle style)
		{
			string size = Attr(font, ".", "size") ?? Attr(font, ".", "Size");
			string styleName = Attr(font, ".", "style");
			if (!string.IsNullOrEmpty(styleName))
				style = (FontStyle)Enum.Parse(typeof(FontStyle), styleName, true);
			if (Attr(font, ".", "underline") == "True")
				style |= FontStyle.Underline;
			return new Font(Attr(font, ".", "family") ?? "Tahoma",
				size == null ? 8f : float.Parse(size, CultureInfo.InvariantCulture), style);
		}

		static StringAlignment Align(string name)
		{
			switch (name)
			{
				case "Center":
				case "Middle":
					return StringAlignment.Center;
				case "Right":
				case "Bottom":
					return StringAlignment.Far;
				default:
					return StringAlignment.Near;
			}
		}

		// Scales an image into the box, keeping its proportions, at the box's top left.
		static RectangleF Fit(Image image, RectangleF box)
		{
			float scale = Math.Min(box.Width / image.Width, box.Height / image.Height);
			return new RectangleF(box.X, box.Y, image.Width * scale, image.Height * scale);
		}
	}
}
