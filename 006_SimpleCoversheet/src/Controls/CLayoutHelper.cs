/*
 * Helps lay out custom controls: it shrinks or grows rectangles by a Padding, takes the smaller or
 * larger of two sizes per dimension, and turns a ContentAlignment into TextFormatFlags. The
 * alignment conversion tests the enum value against row and column bit masks, one private method
 * per axis, and ORs the two results.
 */
namespace SimpleCoversheet.Controls
{
  using System;
  using System.Drawing;
  using System.Windows.Forms;

  internal class CLayoutHelper
  {
    /// <summary>
    /// Masks over the ContentAlignment bits: each row occupies one hex digit and each column one
    /// bit within every digit, so MiddleRight (0x040) matches MIDDLE and RIGHT and becomes
    /// VerticalCenter | Right.
    /// </summary>
    public const int INT_ALIGNMENT_TOP = 0x0007;
    public const int INT_ALIGNMENT_MIDDLE = 0x0070;
    public const int INT_ALIGNMENT_BOTTOM = 0x0700;

    public const int INT_ALIGNMENT_LEFT = 0x0111;
    public const int INT_ALIGNMENT_CENTER = 0x0222;
    public const int INT_ALIGNMENT_RIGHT = 0x0444;

    /// <summary>
    /// Moves the origin in by Left and Top and shrinks the size by both sides of each axis; e.g.
    /// (0,0,100,50) with Padding 5 on all sides gives (5,5,90,40). InflateRect reverses this.
    /// </summary>
    public static Rectangle DeflateRect(Rectangle rect, System.Windows.Forms.Padding padding)
    {
      rect.X += padding.Left;
      rect.Y += padding.Top;
      rect.Width -= padding.Horizontal;
      rect.Height -= padding.Vertical;
      return rect;
    }

    public static Rectangle InflateRect(Rectangle rect, System.Windows.Forms.Padding padding)
    {
      rect.X -= padding.Left;
      rect.Y -= padding.Top;
      rect.Width += padding.Horizontal;
      rect.Height += padding.Vertical;
      return rect;
    }

    public static TextFormatFlags GetTextFormatFlags(ContentAlignment alignment)
    {
      return GetTextVerticalAlignment(alignment) | GetTextHorizontalAlignment(alignment);
    }

    /// <summary>
    /// Works per dimension, e.g. (100,20) and (80,40) intersect to (80,20) and unite to (100,40).
    /// </summary>
    public static Size IntersectSizes(Size size1, Size size2)
    {
      return new Size( //
        Math.Min(size1.Width, size2.Width), //
        Math.Min(size1.Height, size2.Height) //
      );
    }

    public static Size UnionSizes(Size size1, Size size2)
    {
      return new Size( //
        Math.Max(size1.Width, size2.Width), //
        Math.Max(size1.Height, size2.Height) //
      );
    }

    /// <summary>
    /// Top-row alignments match neither mask and keep Default, whose value equals Top; the
    /// horizontal method falls back the same way to Left.
    /// </summary>
    private static TextFormatFlags GetTextVerticalAlignment(ContentAlignment alignment)
    {
      TextFormatFlags flags = TextFormatFlags.Default;
      if ((((int)alignment) & INT_ALIGNMENT_MIDDLE) > 0)
        flags = TextFormatFlags.VerticalCenter;
      else if ((((int)alignment) & INT_ALIGNMENT_BOTTOM) > 0)
        flags = TextFormatFlags.Bottom;
      return flags;
    }

    private static TextFormatFlags GetTextHorizontalAlignment(ContentAlignment alignment)
    {
      TextFormatFlags flags = TextFormatFlags.Default;
      if ((((int)alignment) & INT_ALIGNMENT_CENTER) > 0)
        flags = TextFormatFlags.HorizontalCenter;
      else if ((((int)alignment) & INT_ALIGNMENT_RIGHT) > 0)
        flags = TextFormatFlags.Right;
      return flags;
    }
  }
}
