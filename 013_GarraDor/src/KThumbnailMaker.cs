/*
 * Scales a rectangular region of an image into a target bitmap with bicubic filtering, optionally
 * letterboxing it to keep its proportions. GetResizedBitmap passes the whole image as the region
 * to GetResizedPartialBitmap. That method allocates the target and calls
 * ResizePartialBitmapIntoBitmap, which fills the target with BackColor and then draws the region
 * into it.
 */
using System;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing;

namespace GarraDor
{
	public class KThumbnailMaker
	{
		/// <summary>
		/// When false, the default, the region is stretched over the whole target. When true, it is
		/// fitted and centred, with BackColor bands on two sides.
		/// </summary>
		public bool PreserveAspectRatio { get; set; }
		public KThumbnailMaker()
		{
			PreserveAspectRatio = false;
		}

		/// <summary>
		/// Not set by the constructor, so it starts as Color.Empty, whose ARGB is 0, which makes
		/// the bands transparent.
		/// </summary>
		public Color BackColor { get; set; }

		public void ResizePartialBitmapIntoBitmap(ref Bitmap destImage, Image inputImage, Rectangle inputRect)
		{
			int outputWidth = destImage.Width;
			int outputHeight = destImage.Height;
			Rectangle destRect = new Rectangle(0, 0, outputWidth, outputHeight);
			Rectangle newDrawRect = new Rectangle(0, 0, outputWidth, outputHeight);

			if (outputWidth <= 0 || outputHeight <= 0)
			{
				throw new Exception("Output image dimensions must be greater than zero.");
			}

			int inputWidth = inputRect.Width;
			int inputHeight = inputRect.Height;

			if (inputWidth <= 0 || inputHeight <= 0)
			{
				throw new Exception("Input image dimensions must be greater than zero.");
			}

			if (PreserveAspectRatio)
			{
				double inRatio = (double)inputWidth / (double)inputHeight;
				double outRatio = (double)outputWidth / (double)outputHeight;
				if (inRatio > outRatio)
				{
					// The input is relatively wider, so full width is kept and height shrinks. For
					// example, a 400x200 region (ratio 2.0) drawn into 100x100 (ratio 1.0) gives
					// newHeight = floor(100 * 1.0 / 2.0) = 50 and Y = (100 - 50) / 2 = 25, so the
					// band is 0,25,100,50.
					int newHeight = (int)Math.Floor(outputHeight * outRatio / inRatio);
					newDrawRect = new Rectangle(0, (outputHeight - newHeight) / 2, outputWidth, newHeight);
				}
				else if (inRatio < outRatio)
				{
					// The input is relatively taller, so full height is kept and width shrinks,
					// centred horizontally by the same arithmetic.
					int newWidth = (int)Math.Floor(outputWidth * inRatio / outRatio);
					newDrawRect = new Rectangle((outputWidth - newWidth) / 2, 0, newWidth, outputHeight);
				}
				else
				{
					newDrawRect = destRect;
				}

				// Clamps the draw rectangle to the target bounds.
				if (newDrawRect.X < 0)
				{
					newDrawRect.X = 0;
				}
				if (newDrawRect.Y < 0)
				{
					newDrawRect.Y = 0;
				}
				if (newDrawRect.Height > outputHeight)
				{
					newDrawRect.Height = outputHeight;
				}
				if (newDrawRect.Width > outputWidth)
				{
					newDrawRect.Width = outputWidth;
				}
			}

			// Copies the source DPI to the target, so the output carries the same resolution
			// metadata.
			destImage.SetResolution(inputImage.HorizontalResolution, inputImage.VerticalResolution);
			using (Graphics w = Graphics.FromImage(destImage))
			{
				// With SourceCopy, drawn pixels replace the background fill, alpha included,
				// rather than blending with it.
				w.CompositingMode = CompositingMode.SourceCopy;
				w.CompositingQuality = CompositingQuality.HighQuality;
				w.InterpolationMode = InterpolationMode.HighQualityBicubic;
				w.SmoothingMode = SmoothingMode.HighQuality;
				w.PixelOffsetMode = PixelOffsetMode.HighQuality;

				using (ImageAttributes wrapImageAttributes = new ImageAttributes())
				{
					// TileFlipXY mirrors the source beyond its edges. Bicubic sampling at the
					// region border then reads reflected pixels instead of empty ones, which
					// avoids a faint halo.
					wrapImageAttributes.SetWrapMode(WrapMode.TileFlipXY);
					using(SolidBrush backBrush = new SolidBrush(BackColor))
					{
						w.FillRectangle(backBrush, destRect);
					}
					// Maps the source region, given in pixels, onto newDrawRect, which is the
					// whole target unless letterboxing shrank it.
					w.DrawImage(inputImage,	newDrawRect,
					inputRect.X, inputRect.Y, inputRect.Width, inputRect.Height,
					GraphicsUnit.Pixel, wrapImageAttributes);
				}
			}
		}

		public Bitmap GetResizedPartialBitmap(Image inputImage, Rectangle inputRect, int desiredWidth, int desiredHeight)
		{
			Bitmap outputImage = new Bitmap(desiredWidth, desiredHeight);
			ResizePartialBitmapIntoBitmap(ref outputImage, inputImage, inputRect);	
			return outputImage;
		}
		public Bitmap GetResizedBitmap(Image inputImage, int desiredWidth, int desiredHeight)
		{
			Rectangle inputRect = new Rectangle(0, 0, inputImage.Width, inputImage.Height);
			return GetResizedPartialBitmap(inputImage, inputRect, desiredWidth, desiredHeight);
		}

	}
}
