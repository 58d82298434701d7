using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace SimpleCoversheet
{
	/// <summary>
	/// This class defines several utilities
	/// </summary>
	public static class CUtils
	{
		/// <summary>
		/// Determine whether a key is up or down at the time the function is called,
		/// and whether the key was pressed after a previous call to GetAsyncKeyState.
		/// The high-order bit of the return value indicates whether the key is down or not
		/// </summary>
		/// <param name="key">Virtual-key code.</param>
		/// <returns>If the function succeeds, the return value specifies
		/// whether the key is up or down at the time the function is called,
		/// and whether the key was pressed after a previous call to GetAsyncKeyState.
		/// The high-order bit is 1 if the key is down; otherwise, it is 0.
		/// The low-order bit is 1 if the key has been pressed after a previous call to GetAsyncKeyState;
		/// otherwise, it is 0.</returns>
		[DllImport("user32.dll")]
		public static extern int GetAsyncKeyState(int key);

		/// <summary>
		/// Convert units measures
		/// </summary>
		/// <param name="unitsFrom">The measure units to convert from</param>
		/// <param name="unitsTo">The measure units to convert to</param>
		/// <param name="fromValue">The value to convert</param>
		/// <param name="dpi">The dpi used when converting from or to pixels</param>
		/// <returns>The converted value</returns>
		public static float Convert(GraphicsUnit unitsFrom, GraphicsUnit unitsTo, 
			float fromValue, float dpi)
		{
			// Stays 1 when both units are the same, so the value comes back unchanged.
			float convertion = 1;
			switch (unitsFrom)
			{
				case GraphicsUnit.Inch:
					switch (unitsTo)
					{
						case GraphicsUnit.Inch:
							break;
						case GraphicsUnit.Millimeter:
							convertion = 25.4F;
							break;
						case GraphicsUnit.Pixel:
							convertion = dpi;
							break;
						case GraphicsUnit.Point:
							convertion = 72;
							break;
						case GraphicsUnit.Document:
							// Document units are 1/300 inch.
							convertion = 300;
							break;
						default:
							throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
					}
					break;
				case GraphicsUnit.Millimeter:
					switch (unitsTo)
					{
						case GraphicsUnit.Millimeter:
							break;
						case GraphicsUnit.Inch:
							// One millimetre is 1/25.4 inch.
							convertion = 0.03937008F;
							break;
						case GraphicsUnit.Pixel:
							// Example: 210 mm at 96 DPI is 210 × 0.03937008 × 96, about 793.7 px.
							convertion = 0.03937008F * dpi;
							break;
						case GraphicsUnit.Point:
							convertion = 2.8346457F;
							break;
						case GraphicsUnit.Document:
							convertion = 11.811024F;
							break;
						default:
							throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
					}
					break;
				case GraphicsUnit.Pixel:
					switch (unitsTo)
					{
						case GraphicsUnit.Pixel:
							break;
						case GraphicsUnit.Inch:
							// Example: 192 px at 96 DPI is 2 in.
							convertion = 1 / dpi;
							break;
						case GraphicsUnit.Millimeter:
							convertion = 1 / dpi * 25.4F;
							break;
						case GraphicsUnit.Point:
							convertion = 72 / dpi;
							break;
						case GraphicsUnit.Document:
							convertion = 300 / dpi;
							break;
						default:
							throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
					}
					break;
				case GraphicsUnit.Point:
					switch (unitsTo)
					{
						case GraphicsUnit.Point:
							break;
						case GraphicsUnit.Inch:
							convertion = 1F / 72F;
							break;
						case GraphicsUnit.Millimeter:
							convertion = 1F / 72F * 25.4F;
							break;
						case GraphicsUnit.Pixel:
							convertion = dpi / 72;
							break;
						case GraphicsUnit.Document:
							convertion = 300F / 72F;
							break;
						default:
							throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
					}
					break;
				case GraphicsUnit.Document:
					switch (unitsTo)
					{
						case GraphicsUnit.Document:
							break;
						case GraphicsUnit.Inch:
							convertion = 1F/300F;
							break;
						case GraphicsUnit.Millimeter:
							convertion = 1F/300F*25.4F;
							break;
						case GraphicsUnit.Pixel:
							convertion = dpi/300;
							break;
						case GraphicsUnit.Point:
							convertion = 72F/300F;
							break;
						default:
							throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
					}
					break;
				default:
					throw new NotSupportedException(Controls.Localization.ControlsLocalizer.CUtils_ConversionNotSupported);
			}

			return fromValue * convertion;
		}

		/// <summary>
		/// Returns the convertion factor grom a dpi to another.
		/// </summary>
		/// <param name="sourceUnits">The units that represents the source value.</param>
		/// <param name="fromDPI">The dpi to convert from.</param>
		/// <param name="toDPI">The dpi to convert to.</param>
		/// <param name="fromValue">The value based on fromDPI that will result in a value based on toDPI.</param>
		public static float DPIConvertion(GraphicsUnit sourceUnits, float fromDPI, float toDPI, float fromValue)
		{
			float convertion = 1;
			switch (sourceUnits) 
			{
				case GraphicsUnit.Inch:
				case GraphicsUnit.Millimeter:
					// Example: from 96 to 192 DPI gives 0.5.
					convertion = fromDPI /toDPI;
					break;
				case GraphicsUnit.Pixel:
				case GraphicsUnit.Point:
					break;
			}

			return convertion;
		}

		/// <summary>
		/// Returns a converted RectangleF structure to a Rectangle structure based on the Pixel measure units.
		/// </summary>
		/// <param name="rectangleToConver">The RectangleF structure to convert.</param>
		/// <param name="fromMeasureUnits">The measure unit of the rectangle to convert.</param>
		/// <param name="DpiX">The DPI in table X for converting.</param>
		/// <param name="DpiY">The DPI in table Y for converting.</param>
		public static Rectangle GetPixelRectangle(RectangleF rectangleToConver, GraphicsUnit fromMeasureUnits, float DpiX, float DpiY) 
		{
			// Each coordinate is rounded to the nearest pixel independently, so width and height
			// can differ by one from the rounded right or bottom edge.
			Point location = new Point(
				(int)Math.Round(Convert(fromMeasureUnits, GraphicsUnit.Pixel, rectangleToConver.Location.X, DpiX), 0),
				(int)Math.Round(Convert(fromMeasureUnits, GraphicsUnit.Pixel, rectangleToConver.Location.Y, DpiY), 0));

			Size size = new Size(
				(int)Math.Round(Convert(fromMeasureUnits, GraphicsUnit.Pixel, rectangleToConver.Size.Width, DpiX), 0),
				(int)Math.Round(Convert(fromMeasureUnits, GraphicsUnit.Pixel, rectangleToConver.Size.Height, DpiY), 0));

			return new Rectangle(location, size);
		}

		/// <summary>
		/// Returns an estimated size of the string contained in the specified font.
		/// </summary>
		/// <param name="text">The string to calculate</param>
		/// <param name="font">The font to use in the calculation.</param>
		/// <param name="exactMeasure">If TRUE, the return size will the measurement exact to the pixel.
		/// 			If FALSE, the returned size will be based on the height of the font; this should be
		/// 			useful for single or multiple lines of text.
		/// 			.</param>
		/// <returns>A new Size structure that represents the bounds of the text based on the supplied
		/// font.</returns>
		public static Size MeasureString(string text, Font font, bool exactMeasure)
		{
			// Font size in pixels at a fixed 96 DPI, rounded up; it also sets the scratch bitmap
			// size.
			int sizeInPixels = (int)Math.Ceiling(
				Convert(font.Unit, GraphicsUnit.Pixel, font.Size, 96));

			// Empty text is measured as a single bar so a height still comes back.
			if (string.IsNullOrEmpty(text)) {
				text = "|";

			}else if (text.Trim().Length == 0) {

				// Whitespace-only text draws nothing, so bars at both ends make its width show up
				// in the measured pixels.
				text = "|" + text + "|";
			}

			// Scratch bitmap: one font height per character plus 10 pixels across, and two font
			// heights tall.
			Size s = new Size(text.Length * sizeInPixels + 10, sizeInPixels * 2);
			Bitmap bmp = new Bitmap(s.Width, s.Height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
			Graphics g = Graphics.FromImage(bmp);
			g.Clear(Color.White);
			g.DrawString(text, font, Brushes.Black, PointF.Empty);

			Rectangle r = GetNonWhitePixelRectangle(bmp, 
				new Rectangle(0, 0, bmp.Width, bmp.Height));
			g.Dispose();
			bmp.Dispose();

			if (exactMeasure)
			{
				return r.Size;
			}
			else
			{
				// Uses at least the font's pixel height so short glyphs still give a whole line
				// height.
				return new Size(r.Width, Math.Max(sizeInPixels, r.Height));
			}
		}

		/// <summary>
		/// Returns the rectangle that represents the area of non white space in the specified bitmap.
		/// </summary>
		/// <param name="bmp">The bitmap to search in. The PixelFormat of the bitmap must be
		/// Format24bppRgb.</param>
		/// <param name="searchRectangle">The search rectangle in the bitmap.</param>
		public static unsafe Rectangle GetNonWhitePixelRectangle(Bitmap bmp, Rectangle searchRectangle)
		{

			if (bmp.PixelFormat != System.Drawing.Imaging.PixelFormat.Format24bppRgb)
			{
				throw new NotSupportedException("Only bitmaps with pixel format Format24bppRgb are supported.");
			}

			Rectangle result = Rectangle.Empty;
			System.Drawing.Imaging.BitmapData bmpData = bmp.LockBits(searchRectangle, System.Drawing.Imaging.ImageLockMode.ReadOnly, bmp.PixelFormat);

			//Stride is defined as the byte width of a scan line in a bitmap,
			//that is, the memory address difference between the beginning
			//of one scan line and the beginning of the next
			if (bmpData.Stride < 0) 
			{
				throw new NotSupportedException("Negative stride is not supported.");
			}

			try
			{
				byte* pPixel = (byte*)(void*)bmpData.Scan0;
				const byte whitePixelColor = 255;

				// Limits the scan to the bitmap, so the rows and columns read stay inside the
				// locked memory.
				int startCoordinateX = Math.Max(searchRectangle.X, 0);
				int endCoordinateX = Math.Min(searchRectangle.Width + searchRectangle.X, bmp.Width);
				int startCoordinateY = Math.Max(searchRectangle.Y, 0);
				int endCoordinateY = Math.Min(searchRectangle.Y + searchRectangle.Height, bmp.Height);

				int minCoordinateX = -1;
				int maxCoordinateX = 0;
				int minCoordinateY = endCoordinateY + 1;
				int maxCoordinateY = -1;

				bool firstRun = true;

				// Scans column by column, so the first column with a dark pixel is the left edge
				// and the last such column is the right edge.
				for (int x = startCoordinateX; x < endCoordinateX; x++)
				{
					byte pixelBits = whitePixelColor;

					for (int y = startCoordinateY; y < endCoordinateY; y ++) 
					{
						//since we use 24bpp bitmaps, and each memory cell corresponses to 
						//a pixel info, we start from the BGR color finding the smallest number that
						//indicates the biggest distance to white color
						int columnOffset = (x - searchRectangle.X) * 3;
						// ANDing the three BGR bytes gives 255 only when all of them are 255, that
						// is, only for a white pixel.
						pixelBits &= *(pPixel + (y - searchRectangle.Y) * bmpData.Stride + columnOffset);
						pixelBits &= *(pPixel + (y - searchRectangle.Y) * bmpData.Stride + columnOffset + 1);
						pixelBits &= *(pPixel + (y - searchRectangle.Y) * bmpData.Stride + columnOffset + 2);

						//if we find a pixel with non-white color, we need to track the top and bottom
						//pixels because the non-white pixel we are tracking is not guaranted to be the
						//top-most pixel or bottom-most pixel.
						if (pixelBits != whitePixelColor)
						{

							//set the left-most pixel coordinate
							if (firstRun)
							{
								minCoordinateX = x;
								firstRun = false;
							}

							//sets the coordinates of the y closest to Height and the y closest to 0
							//to be the bottom and top most pixels of the bounding rectangle.
							//this assumes that all pixels above these pixels are white
							//there is no way to assert that the pixel is really white until all pixels
							//are scanned.
							minCoordinateY = Math.Min(minCoordinateY, y);
							maxCoordinateY = Math.Max(y, maxCoordinateY);

							//set the right-most pixel coordinate until the last known pixel
							//if we are do not find a pixel at last x - 1 pixel, that will mean
							//that we found the right-most pixel from last == x
							maxCoordinateX = x;
							// Reset so the next pixel in the column is tested on its own.
							pixelBits = whitePixelColor;
						}
					}
				}

				// If no dark pixel is found, the result stays Rectangle.Empty.
				if (minCoordinateX >= 0)
				{
					// Width and height add one because both edge coordinates count as part of the
					// rectangle.
					result = new Rectangle(minCoordinateX, minCoordinateY,
						maxCoordinateX - minCoordinateX + 1,
						maxCoordinateY - minCoordinateY + 1);
				}

			}
			catch (Exception)
			{
				// just to avoid to continue if finding the rectangle failed
			}
			finally
			{
				// Always unlocks, even after a failure, so the bitmap can still be used.
				bmp.UnlockBits(bmpData);
			}

			return result;
		}
	}
}
