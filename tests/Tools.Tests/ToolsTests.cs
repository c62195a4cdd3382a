/*
 * Exercises the Tools event buses, the string and colour map helpers, and two Windows Forms
 * controls. The event tests attach handlers to the static Instance of ApplicationEventListener or
 * AssayEventListener. They send through the static methods and detach afterwards, so no handler
 * outlives its test. The control tests host each control in a shown Form and pump
 * Application.DoEvents before checking its state and painting it to a bitmap.
 */
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Windows.Forms;
using Tools;
using Xunit;

// The Windows Forms tests crash Mono now and then (SIGSEGV) while other classes run beside them: one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class EventBusTests
{
    [Fact]
    public void SendEventReachesEverySubscriberAndIsDroppedWithNone()
    {
        // Sending with no handler attached must not throw; the message is dropped and never
        // reaches the handlers attached later.
        ApplicationEventListener.SendEvent("open", "none attached");
        var got = new List<string>();
        ApplicationEventMessageHandler a = (s, e) => got.Add("a:" + e.Command + "," + e.Args);
        ApplicationEventMessageHandler b = (s, e) => got.Add("b:" + e.Command + "," + e.Args);
        ApplicationEventListener.Instance.ApplicationEventEventHandler += a;
        ApplicationEventListener.Instance.ApplicationEventEventHandler += b;
        ApplicationEventListener.SendEvent("open", "file.sdf");
        ApplicationEventListener.Instance.ApplicationEventEventHandler -= a;
        ApplicationEventListener.Instance.ApplicationEventEventHandler -= b;
        // Handlers run in the order they were attached, and each receives both the command and the
        // args.
        Assert.Equal(new[] { "a:open,file.sdf", "b:open,file.sdf" }, got);
    }

    [Fact]
    public void AssayEventsCarryChannelTimeDataAndDescription()
    {
        var got = new List<AssayEventMessageEventArgs>();
        AssayEventMessageHandler h = (s, e) => got.Add(e);
        AssayEventListener.Instance.AssayEventEventHandler += h;
        AssayEventListener.AddAssayEvent(2, 12.5, "A1", "inject");
        AssayEventListener.AppendAssayEvent(3, "B2", "wash");
        AssayEventListener.Instance.AssayEventEventHandler -= h;
        Assert.Equal(2, got[0].Channel);
        Assert.Equal(12.5, got[0].Time);
        Assert.Equal("A1", got[0].Data);
        Assert.Equal("inject", got[0].Description);
        // AppendAssayEvent is given no time, so its event carries -1.
        Assert.Equal(-1, got[1].Time);
        Assert.Equal("wash", got[1].Description);
    }
}

public class HelperTests
{
    [Fact]
    public void RemoveEmbeddedSpacesRemovesAllWhitespace()
    {
        // Spaces, tabs, carriage returns and line feeds all go, not only those between words.
        Assert.Equal("abc", StringManipulation.RemoveEmbeddedSpaces(" a b\tc\r\n"));
    }

    [Fact]
    public void ColorMapsRunFromDarkRedToWhite()
    {
        Assert.Equal(256, ColorMaps.HOT.GetLength(0));
        // Row 47 of the 256-row HOT map is half red, and the last HSV row is white.
        Assert.Equal(new[] { 0.5, 0, 0 }, new[] { ColorMaps.HOT[47, 0], ColorMaps.HOT[47, 1], ColorMaps.HOT[47, 2] });
        Assert.Equal(new[] { 1.0, 1, 1 }, new[] { ColorMaps.HSV[255, 0], ColorMaps.HSV[255, 1], ColorMaps.HSV[255, 2] });
    }
}

public class ControlTests
{
    [Fact]
    public void DataGridEnhancedShowsRowsInAForm()
    {
        var table = new DataTable();
        table.Columns.Add("Name");
        table.Rows.Add("run 1");
        table.Rows.Add("run 2");
        using (var form = new Form())
        {
            var grid = new DataGridEnhanced { DataSource = table, Dock = DockStyle.Fill };
            form.Controls.Add(grid);
            form.Show();
            Application.DoEvents();
            // The indexer takes the column first and then the row, so [0, 1] is the second row.
            Assert.Equal("run 2", grid[0, 1].Value);
            Assert.Equal(DataGridViewColumnSortMode.Programmatic, grid.Columns[0].SortMode);
            // Painting to a bitmap runs the control's drawing code; the step passes if nothing
            // throws.
            using (var bmp = new Bitmap(grid.Width, grid.Height)) grid.DrawToBitmap(bmp, grid.ClientRectangle);
        }
    }

    [Fact]
    public void ControlTranparentShowsItsBackgroundImage()
    {
        using (var form = new Form())
        {
            var control = new ControlTranparent();
            form.Controls.Add(control);
            form.Show();
            Application.DoEvents();
            // The control comes with a 200 by 315 background image, although none is set here.
            Assert.Equal(new Size(200, 315), control.BackgroundImage.Size);
            using (var bmp = new Bitmap(control.Width, control.Height)) control.DrawToBitmap(bmp, control.ClientRectangle);
        }
    }
}
