using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Atalasoft.Imaging.WinControls;
using Simple.FileEditor.Client;
using Xunit;

// SimpleViewer on a form, as a COM host places it (needs a display: Xvfb).
// data/three.tif and data/three.pdf: three pages each.
public class SimpleViewerTests
{
    static readonly string Data = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

    [Theory]
    [InlineData("three.tif")]
    [InlineData("three.pdf")]
    public void FileIsOpenedPagedAndZoomedWithItsThumbnails(string name)
    {
        using (var form = new Form())
        {
            var viewer = new SimpleViewer();
            form.Controls.Add(viewer);
            form.Show();
            iSimpleViewer v = viewer;
            v.Image = Path.Combine(Data, name);
            ThumbnailView thumbs = viewer.Controls.OfType<ThumbnailView>().Single();
            Assert.Equal(3, v.PageCount);
            Assert.Equal(3, thumbs.Items.Count);

            v.PageNumber = 3;
            v.PageNumber = 4;
            Assert.Equal(3, v.PageNumber);
            Assert.Equal(2, thumbs.SelectedItems.Single().FrameIndex);
            // Each thumbnail draws its (white) page in its frame: on a grey view, white shows.
            thumbs.BackColor = Color.DimGray;
            using (var shot = new Bitmap(thumbs.Width, thumbs.Height))
            {
                thumbs.DrawToBitmap(shot, new Rectangle(Point.Empty, shot.Size));
                Assert.True(Enumerable.Range(0, shot.Width * shot.Height).Count(i => shot.GetPixel(i % shot.Width, i / shot.Width).ToArgb() == -1) > 3000);
            }

            v.PageZoom = 2;
            var anno = viewer.Controls.OfType<Atalasoft.Annotate.UI.AnnotateViewer>().Single();
            Assert.Equal(10, anno.Zoom);
            // Ctrl + one wheel step up: PageZoom goes up by 0.02.
            typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(viewer, new object[] { new KeyEventArgs(Keys.Control | Keys.ControlKey) });
            typeof(Control).GetMethod("OnMouseWheel", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(anno, new object[] { new MouseEventArgs(MouseButtons.None, 0, 0, 0, 120) });
            Assert.Equal(2.02, v.PageZoom, 6);
            v.ZoomWidth();
            Assert.NotEqual(2, v.PageZoom);

            v.Image = Path.Combine(Data, "barcodes.png");   // one page after page 3 of 3
            Assert.Single(thumbs.Items);
        }
    }
}
