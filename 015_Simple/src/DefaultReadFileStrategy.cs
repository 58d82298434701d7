/*
 * Fallback strategy that accepts any stream and decodes the requested frame straight into an
 * AtalaImage, with no annotation transform.
 */
using System.Drawing.Drawing2D;
using System.IO;
using System.Runtime;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;

public class DefaultReadFileStrategy : IReadFileStrategy
{

    public bool CanRead(Stream s) => true;

    public AtalaImage GetFrameFromFile(Stream s, int i, ref Matrix transformForAnnotations)
    {
        transformForAnnotations = null;
        return new AtalaImage(s, i, null);
    }
}
