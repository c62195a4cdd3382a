/*
 * Lays out a one-section template with a parameter text, a stretched picture and an 80-row table,
 * prints it into bitmaps and checks the recorded texts and one pixel. Render runs the print job by
 * hand: OnBeginPrint clears the cached layout, then OnPrintPage is called on a fresh white page
 * until HasMorePages turns false.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Drawing.Printing;
using System.Linq;
using System.Xml;
using Stampa;
using Xunit;

namespace Stampa.Tests
{
	public class ReportDocumentTests
	{
		// Records every text the report draws, and draws it as usual.
		class RecordingReport : ReportDocument
		{
			public readonly List<string> Texts = new List<string>();

			protected override void DrawText(Graphics g, string text, Font font, Brush brush, RectangleF bounds, StringFormat format)
			{
				Texts.Add(text);
				base.DrawText(g, text, font, brush, bounds, format);
			}

			// Prints each page into an 850 x 1100 bitmap, one pixel per 1/100 inch. (Mono's
			// PrintDocument.Print needs an installed printer for its page settings.)
			public List<Bitmap> Render()
			{
				var pages = new List<Bitmap>();
				// A preview controller makes ReportDocument draw text directly instead of scaling
				// it for a Mono printer page.
				PrintController = new PreviewPrintController();
				OnBeginPrint(new PrintEventArgs());
				PrintPageEventArgs e;
				do
				{
					var page = new Bitmap(850, 1100);
					pages.Add(page);
					using (Graphics g = Graphics.FromImage(page))
					{
						g.Clear(Color.White);
						e = new PrintPageEventArgs(g, new Rectangle(100, 100, 650, 900), new Rectangle(0, 0, 850, 1100), null);
						OnPrintPage(e);
					}
				} while (e.HasMorePages);
				return pages;
			}
		}

		const string Template = @"<report><parameters><parameter name='fileName' defaultValue='' /></parameters>
<section name='chartSection'><flowOrder value='1,2' /><content>
  <textField name='fileName' x='50' y='40' width='400' height='20' Layout='EveryPage'><text value='File: $P{fileName}' /></textField>
  <pictureBox name='chart' x='50' y='100' width='200' height='100' Layout='FirstPage'><stretch value='True' /></pictureBox>
  <table name='curves' x='50' y='300' width='400' height='50' dataSource='curves' cellHeight='18' Layout='EveryPage'>
    <dataRows><sortExpression value='n asc' /></dataRows>
    <columns><column name='n' label='Number' width='100' align='Right' /><column name='name' label='Curve' width='300' align='Left' /></columns>
  </table>
</content></section></report>";

		[Fact]
		public void PrintsParameterTextPictureAndEveryTableRowAcrossPages()
		{
			var template = new XmlDocument();
			template.LoadXml(Template);
			var table = new DataTable("curves");
			table.Columns.Add("n", typeof(int));
			table.Columns.Add("name");
			for (int i = 79; i >= 0; i--)
				table.Rows.Add(i, "curve " + i);
			var chart = new Bitmap(20, 10);
			using (Graphics g = Graphics.FromImage(chart))
				g.Clear(Color.Red);

			var report = new RecordingReport();
			report.AddPicture("chart", chart);
			report.AddData(table);
			report.SetParameters(new Hashtable { { "fileName", "run7.sdf" } });
			report.setXML(template, "");
			List<Bitmap> pages = report.Render();

			// The picture and table stack in flowOrder 1,2, and the table starts at y 300. With
			// the page bottom at 1000, page one holds the header and 37 rows, ending at y 984, so
			// the other 43 rows go on page two under a new header.
			Assert.True(pages.Count >= 2, "80 rows of 18/100 inch flow onto a second page");
			Assert.Equal(pages.Count, report.Texts.Count(t => t == "File: run7.sdf"));
			Assert.Equal(pages.Count, report.Texts.Count(t => t == "Curve"));
			// Rows were added from 79 down to 0, and the n asc sort on the int column puts them
			// back in numeric order.
			Assert.Equal(Enumerable.Range(0, 80).Select(i => "curve " + i), report.Texts.Where(t => t.StartsWith("curve ")));
			// The picture is stretched over x 50 to 250 and y 100 to 200, so the pixel at
			// (150,150) falls inside it.
			Assert.Equal(Color.Red.ToArgb(), pages[0].GetPixel(150, 150).ToArgb());
		}
	}
}
