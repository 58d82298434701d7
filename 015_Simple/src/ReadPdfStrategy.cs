/*
 * Renders PDF pages at 300 dpi with its own PdfDecoder and returns a scale matrix, so annotations
 * placed against the registered PdfDecoder's resolution line up with the larger raster.
 */
using System.Drawing.Drawing2D;
using System.IO;
using Atalasoft.Imaging;
using Atalasoft.Imaging.Codec;
using Atalasoft.Imaging.Codec.Pdf;

public class ReadPdfStrategy : IReadFileStrategy
{
    private PdfDecoder _pdf;
    private float      _pdfRatio;

    public ReadPdfStrategy()
    {
        _pdf = new Atalasoft.Imaging.Codec.Pdf.PdfDecoder();
        _pdf.Resolution = 300;
        _pdf.RenderSettings = new RenderSettings()
        {
            AnnotationSettings = AnnotationRenderSettings.RenderNone
        };
        
        var codec = RegisteredDecoders.GetDecoderFromType(typeof(PdfDecoder)) as PdfDecoder;
        if (codec == null)
        {
            throw new CodecException("PdfDecoder must be registered.");
        }

        // Ratio of this decoder's resolution to the registered one. For example, if the registered
        // decoder uses 100 dpi, 300 / 100 gives 3, so annotation coordinates are tripled.
        _pdfRatio = (float)_pdf.Resolution / codec.Resolution;
    }

    public bool CanRead(Stream s)
    {
        // Rewinds first, because another check may already have read from the same stream.
        s.Position = 0;
        return _pdf.IsValidFormat(s);
    }

    public AtalaImage GetFrameFromFile(Stream s, int i, ref Matrix transformForAnnotations)
    {
        return RenderPdfPage(s, i, ref transformForAnnotations);
    }

    private AtalaImage RenderPdfPage(Stream s, int i, ref Matrix transformForAnnotations)
    {
        transformForAnnotations = new Matrix();
        transformForAnnotations.Scale(_pdfRatio, _pdfRatio);
        return _pdf.Read(s, i, null);
    }
}
