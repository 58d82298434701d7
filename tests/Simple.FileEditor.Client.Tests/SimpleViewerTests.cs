using System;
using System.IO;
using System.Linq;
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

            v.PageZoom = 2;
            Assert.Equal(10, viewer.Controls.OfType<Atalasoft.Annotate.UI.AnnotateViewer>().Single().Zoom);
            v.ZoomWidth();
            Assert.NotEqual(2, v.PageZoom);
        }
    }
}
