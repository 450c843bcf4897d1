using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace GarraDor
{
	/* Description:
	 * Provide support for rendering a bitmap containing text
	 * using a history, meaning some number of the most-recently added lines 
	 * are drawn in bitmap space.
	 * This allows you to render a log-like output but constrained to a 
	 * portion of a bitmap.
	 *
	 */

	public class KTextHistoryRender
	{
		private const int DEFAULT_FONT_DOES_NOT_FIT_USE_MINRENDER = 0;

		public string FontName { get; set; }
		public Color ForeColor { get; set; }
		public Color BackColor { get; set; }

		public int HistoryItemCount { get; set; }

		public KTextHistoryRender()
		{
			FontName = "Tahoma"; // Available on every Windows OS
			ForeColor = Color.Black;
			BackColor = Color.White;
			HistoryItemCount = 10;
		}
		private int GetMaxRenderedLineHeight(IList<string> lines, int fontHeight)
		{
			int maxRenderedHeight = 0;

			if (fontHeight <= 0)
			{
				return 0;
			}

			using(Font font = new Font(FontName, fontHeight, FontStyle.Regular))
			{
				foreach(string line in lines)
				{
					Size size = TextRenderer.MeasureText(line, font);
					if( size.Height > maxRenderedHeight)
					{
						maxRenderedHeight = size.Height;
					}
				}
			}
			return maxRenderedHeight;
		}

		private int GetRenderedLineWidth(string line, int fontHeight)
		{
			int renderedWidth = 0;

			if (fontHeight <= 0)
			{
				return 0;
			}

			using (Font font = new Font(FontName, fontHeight, FontStyle.Regular))
			{
				renderedWidth = TextRenderer.MeasureText(line, font).Width;
			}

			return renderedWidth;
		}

		private int GetDefaultFontHeight(IList<string> lines, int outputHeight,out int maxRenderedLineHeight)
		{
			int lineCount = lines.Count();
			if (lineCount < HistoryItemCount)
			{
				lineCount = HistoryItemCount;
			}
			if (lineCount == 0)
			{
				maxRenderedLineHeight = outputHeight;
				return DEFAULT_FONT_DOES_NOT_FIT_USE_MINRENDER; // Use minrender
			}

			int scaledDownDefaultHeight = outputHeight / HistoryItemCount;
			if (scaledDownDefaultHeight == 0)
			{
				maxRenderedLineHeight = outputHeight;
				return DEFAULT_FONT_DOES_NOT_FIT_USE_MINRENDER; // Use minrender
			}

			maxRenderedLineHeight = GetMaxRenderedLineHeight(lines, scaledDownDefaultHeight);
			if(maxRenderedLineHeight * HistoryItemCount <= outputHeight) {
				return scaledDownDefaultHeight;
			}

			double scale = ((double)scaledDownDefaultHeight / (double)maxRenderedLineHeight);
			scaledDownDefaultHeight = (int)(scaledDownDefaultHeight * scale);
			maxRenderedLineHeight = GetMaxRenderedLineHeight(lines, scaledDownDefaultHeight);
			if (maxRenderedLineHeight * HistoryItemCount <= outputHeight)
			{
				return scaledDownDefaultHeight;
			}

			while (maxRenderedLineHeight * HistoryItemCount >= outputHeight) {
				scaledDownDefaultHeight--;
				if (scaledDownDefaultHeight <= 0)
				{
					return DEFAULT_FONT_DOES_NOT_FIT_USE_MINRENDER; // use minrender
				}
				maxRenderedLineHeight = GetMaxRenderedLineHeight(lines, scaledDownDefaultHeight);
			}
			return scaledDownDefaultHeight; // found it
		}

		private int GetFontHeightForOverwidthString(
			string line, int initialRenderedWidth, 
			int outputWidth, int defaultFontHeight, out int renderedWidth)
		{
			if (initialRenderedWidth <= 0)
			{
				renderedWidth = 0;
				return defaultFontHeight;
			}

			int scaledFontHeight = (defaultFontHeight * outputWidth) / initialRenderedWidth;
			renderedWidth = GetRenderedLineWidth(line, scaledFontHeight);
			while (renderedWidth >= outputWidth)
			{
				scaledFontHeight--;
				if (scaledFontHeight <= 0)
				{
					return DEFAULT_FONT_DOES_NOT_FIT_USE_MINRENDER; // Use minrender
				}
				renderedWidth = GetRenderedLineWidth(line, scaledFontHeight);
			}

			return scaledFontHeight; // found it
		}

		public Bitmap GetNewCleanBitmap(int outputWidth, int outputHeight)
		{
			Bitmap outputBmp = new Bitmap(outputWidth, outputHeight);

			using (Graphics g = Graphics.FromImage(outputBmp))
			{
				using (SolidBrush foreBrush = new SolidBrush(ForeColor))
				using (SolidBrush backBrush = new SolidBrush(BackColor))
				{
					g.FillRectangle(backBrush, 0, 0, outputWidth, outputHeight);
				}
			}

			return outputBmp;
		}

		/* We will progressively render the history lines into a blank bitmap
		 * so that the text looks like it grows until it fills the bitmap.
		 * When it fills the bitmap, the top-most lines from the history are scrolled off
		 * the window. 
		 */ 
		public void GetHistoryTextRenderedIntoBitmap(ref Bitmap bmp, List<string> lines)
		{
			int outputWidth = bmp.Width;
			int outputHeight = bmp.Height;

			using (Graphics g = Graphics.FromImage(bmp))
			{
				using (SolidBrush foreBrush = new SolidBrush(ForeColor))
				using (SolidBrush backBrush = new SolidBrush(BackColor))
				{
					g.FillRectangle(backBrush, 0, 0, outputWidth, outputHeight);

					g.SmoothingMode = SmoothingMode.AntiAlias;
					g.InterpolationMode = InterpolationMode.HighQualityBicubic;
					g.PixelOffsetMode = PixelOffsetMode.HighQuality;

					/* Since things heights are going to vary, we need to
					 * establish a maximum line height and make sure that
					 * the number of lines to display multiplied by this
					 * height will fit in the window.
					 */

					int maxRenderedHeight = 0; // actual rendered size
					int fontHeight = GetDefaultFontHeight(lines, outputHeight, out maxRenderedHeight);

					if(fontHeight <= 0)
					{
						g.Flush();
						return;
					}
					int lineHeight = maxRenderedHeight; // max rendered height for all lines	
		
					using(Font font = new Font(FontName, fontHeight, FontStyle.Regular))
					{
						int yOffset = 0;
						int lineCount = lines.Count();

						int firstLineIndex = 0;
						if(lineCount > HistoryItemCount)
						{
							firstLineIndex = lineCount - HistoryItemCount;
						}

						int eligibleRenderedLineCount = lineCount >= HistoryItemCount?
							HistoryItemCount : lineCount;

						for(int i = firstLineIndex; i < firstLineIndex + eligibleRenderedLineCount; i++)
						{
							string line = lines[i];
							if(line.Length > 0)
							{
								Size size = TextRenderer.MeasureText(line, font);
								Font renderFont = null;
								
								if(size.Width > outputWidth)
								{
									/* Shrink the font for this line until it fits
									 * the output width, keeping it within one line height.
									 */
									int renderedWidth;
									int overwidthFontHeight = GetFontHeightForOverwidthString(
										line, size.Width, outputWidth,
										fontHeight,
										out renderedWidth);
									if (overwidthFontHeight > 0)
									{
										RectangleF rect = new RectangleF(
											(outputWidth - renderedWidth)/2, 
											yOffset, outputWidth, lineHeight);
										renderFont = new Font(FontName, overwidthFontHeight, FontStyle.Regular);
										g.DrawString(line, renderFont, foreBrush, rect);
										renderFont.Dispose();
									}
									yOffset += lineHeight;
								}
								else
								{
									// Normal case 
									int xOffset = (outputWidth - size.Width)/2;
									RectangleF rect = new RectangleF(xOffset, yOffset,				// left, top
																		outputWidth, lineHeight);	// width, height 
																		
									g.DrawString(line, font, foreBrush, rect);
									yOffset += lineHeight;
								}
							}
						}
					}
					g.Flush();
				}
			}
		}
		
	}
}
