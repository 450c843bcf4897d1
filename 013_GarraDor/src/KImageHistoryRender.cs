/*
 * Draws a history of images as a vertical stack of equal-height bands in one bitmap. Each image is
 * scaled to fit its band, keeps its aspect ratio, and is centred on the background colour.
 * RenderFull repaints the whole bitmap from the newest HistoryItemCount images, oldest at the top.
 * RenderIncremental instead shifts the existing bands up by one and draws only the list's last
 * image into the bottom band, so it assumes the bitmap already shows the earlier history. Band
 * geometry is the bitmap height divided by HistoryItemCount, and the brush set through BackColor
 * fills cleared areas.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
namespace GarraDor
{
    public class KImageHistoryRender
    {
        /// <summary>
        /// Never null after construction, because the constructor assigns BackColor.
        /// </summary>
        SolidBrush backgroundBrush;
        Color backgroundColor;
        public Color BackColor
        {
            get
            {
                return backgroundColor;
            }
            set
            {
                backgroundColor = value;
                // A new brush is created on each set; the earlier one is disposed.
                backgroundBrush?.Dispose();
                backgroundBrush = new SolidBrush(backgroundColor);
            }
        }
        /// <summary>
        /// The number of bands; it must be positive, since GetLineHeight divides by it.
        /// </summary>
        public int HistoryItemCount { get; set; }
        public KImageHistoryRender()
        {
            BackColor = Color.White;
            HistoryItemCount = 10;
        }

        /// <summary>
        /// Integer division, so leftover rows fall below the last full band: for a height of 105
        /// and 10 items, each band is 10 rows and rows 100 to 104 are extra.
        /// </summary>
        private int GetLineHeight(int overallHeight)
        {
            return overallHeight / HistoryItemCount;
        }
        private int GetYStart(int overallHeight, int lineIndex)
        {
            // Non-positive inputs map to the top edge rather than giving negative offsets.
            if((overallHeight <= 0)||(HistoryItemCount <= 0)||(lineIndex < 0))
            {
                return 0;
            }
            return GetLineHeight(overallHeight) * lineIndex;
        }
        /// <summary>
        /// Copies band sourceLineIndex onto band sourceLineIndex - 1 within the same bitmap.
        /// </summary>
        private void ShiftUpOneLineWithinBitmap(Graphics graphics, ref Bitmap destBitmap, int sourceLineIndex)
        {
            int destYStart = GetYStart(destBitmap.Height, sourceLineIndex - 1);
            int sourceYStart = GetYStart(destBitmap.Height, sourceLineIndex);
            int lineHeight = GetLineHeight(destBitmap.Height);
            Rectangle sourceRect = new Rectangle(0, sourceYStart, destBitmap.Width, lineHeight);
            Rectangle destRect = new Rectangle(0, destYStart, destBitmap.Width, lineHeight);
            graphics.DrawImage(destBitmap, destRect, sourceRect, GraphicsUnit.Pixel);
        }
        private void ShiftUpBitmapByOneLine(Graphics graphics, ref Bitmap destBitmap)
        {
            // Bands are moved in increasing order, so each band is copied up before the band below
            // it overwrites its old position.
            for(int i = 1; i < HistoryItemCount; i++)
            {
                ShiftUpOneLineWithinBitmap(graphics, ref destBitmap, i);
            }
            // Clears from the start of the last band to the bottom edge, which also blanks any
            // leftover rows from integer division.
            int destYStart = GetYStart(destBitmap.Height, HistoryItemCount - 1);
            Rectangle clearRect = new Rectangle(0, destYStart, destBitmap.Width, destBitmap.Height - destYStart);
            graphics.FillRectangle(backgroundBrush, clearRect);
        }

        /// <summary>
        /// Letterboxes the inputRect part of inputImage into outputRect of destImage. The image is
        /// scaled to the largest size that fits with its aspect ratio kept, and centred along the
        /// other axis. Both rectangles must have positive width and height, or an exception is
        /// thrown.
        /// </summary>
        private void ResizePartialBitmapIntoPartialBitmap(ref Bitmap destImage, Rectangle outputRect, Image inputImage, Rectangle inputRect)
        {
            int outputImageWidth = outputRect.Width;
            int outputImageHeight = outputRect.Height;

            // Determine output size.
            Rectangle destRectOrig = new Rectangle(outputRect.X,
                outputRect.Y, outputImageWidth, outputImageHeight);
            Rectangle destRect = new Rectangle(outputRect.X,
                outputRect.Y, outputImageWidth, outputImageHeight);
            if(outputImageWidth <= 0 || outputImageHeight <= 0)
            {
                throw new Exception("Output rect dimensions must be greater than zero.");
            }

            // Determine what kind of zooming is required and do it.
            int inputImageWidth = inputRect.Width;
            int inputImageHeight = inputRect.Height;
            if (inputImageWidth <= 0 || inputImageHeight <= 0)
            {
                throw new Exception("Input rect dimensions must be greater than zero.");
            }
            double inputRatio = (double)inputImageWidth / (double)inputImageHeight;
            double outputRatio = (double)outputImageWidth / (double)outputImageHeight;
            // When the input is wider in proportion, its width fills the output and its height
            // shrinks. Example: an output of 200x20 (ratio 10) and an input of 400x20 (ratio 20)
            // give scaledHeight floor(20*10/20) = 10 and a top offset of (20-10)/2 = 5.
            if(inputRatio > outputRatio)
            {
                // new image is wider than original
                int scaledHeight = (int)Math.Floor(outputImageHeight * outputRatio / inputRatio);
                destRect = new Rectangle(outputRect.X, outputRect.Y + (outputImageHeight - scaledHeight) / 2,
                    outputImageWidth, scaledHeight);
            }
            else if(inputRatio < outputRatio)
            {
                // new image is taller than original
                int scaledWidth = (int)Math.Floor(outputImageWidth * inputRatio / outputRatio);
                // Here the height fills the output and the width shrinks. Example: an output of
                // 200x20 (ratio 10) and an input of 40x20 (ratio 2) give scaledWidth
                // floor(200*2/10) = 40 and a left offset of (200-40)/2 = 80.
                destRect = new Rectangle((outputImageWidth - scaledWidth) / 2, outputRect.Y,
                    scaledWidth, outputImageHeight);
            }
            else
            {
                // ratios are the same
                destRect = destRectOrig;
            }

            // keep the destination rect within the output rect
            if (destRect.X < outputRect.X)
            {
                destRect.X = outputRect.X;
            }
            if (destRect.Y < outputRect.Y)
            {
                destRect.Y = outputRect.Y;
            }
            if (destRect.Height > outputRect.Height)
            {
                destRect.Height = outputRect.Height;
            }
            if (destRect.Width > outputRect.Width)
            {
                destRect.Width = outputRect.Width;
            }

            using (Graphics destGraphics = Graphics.FromImage(destImage))
            {
                // SourceCopy writes the scaled pixels as they are, alpha included, instead of
                // blending them with what is already in the band.
                destGraphics.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy;
                destGraphics.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality;
                destGraphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
                destGraphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
                destGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;

                using (System.Drawing.Imaging.ImageAttributes wrapMode = new System.Drawing.Imaging.ImageAttributes())
                {
                    // Mirroring the image past its edges gives the bicubic filter real pixels to
                    // sample at the borders, which avoids a faint halo along the edges of the
                    // scaled image.
                    wrapMode.SetWrapMode(System.Drawing.Drawing2D.WrapMode.TileFlipXY);

                    destGraphics.DrawImage(inputImage,destRect, inputRect.X, inputRect.Y, inputRect.Width, inputRect.Height, GraphicsUnit.Pixel, wrapMode);
                }
            }
        }

        /// <summary>
        /// imageHistoryList must not be empty, since Last() throws on an empty list. The new band
        /// runs from the start of the last band to the bottom of the bitmap, so it also takes any
        /// leftover rows.
        /// </summary>
        public void RenderIncremental(ref Bitmap destBitmap,List<Image> imageHistoryList)
        {
            using (Graphics destGraphics = Graphics.FromImage(destBitmap))
            {
                ShiftUpBitmapByOneLine(destGraphics, ref destBitmap);
                int lastLineIndex = HistoryItemCount - 1;
                int yStart = GetYStart(destBitmap.Height, lastLineIndex);
                int lineHeight = GetLineHeight(destBitmap.Height);
                Rectangle clearRect = new Rectangle(0, yStart, destBitmap.Width, destBitmap.Height - yStart);
                Image nextImage = imageHistoryList.Last();
                Rectangle nativeImageRect = new Rectangle(0, 0,
                    nextImage.Width, nextImage.Height);
                ResizePartialBitmapIntoPartialBitmap(ref destBitmap, clearRect, nextImage, nativeImageRect);
            }
        }

        /// <summary>
        /// Fills the whole bitmap with the background, then draws up to HistoryItemCount of the
        /// newest images into bands 0, 1, 2 and so on; unused bands keep the background. Example:
        /// 15 images with 10 bands draws indices 5 to 14, and 3 images fill only the top three
        /// bands. An empty list leaves a blank bitmap.
        /// </summary>
        public void RenderFull(ref Bitmap destBitmap, List<Image> imageHistoryList)
        {
            using (Graphics destGraphics = Graphics.FromImage(destBitmap))
            {
                destGraphics.FillRectangle(backgroundBrush, 0,0,
                    destBitmap.Width,destBitmap.Height);
                int startIndex = 0;
                int imageCount = imageHistoryList.Count;
                if(imageCount > HistoryItemCount)
                {
                    startIndex = imageCount - HistoryItemCount;
                }
                int lineCount = HistoryItemCount;
                if(imageCount < lineCount)
                {
                    lineCount = imageCount;
                }
                int destLineIndex = 0;
                for (int sourceImageIndex = startIndex; sourceImageIndex < startIndex + lineCount; sourceImageIndex++)
                {
                    Image image = imageHistoryList[sourceImageIndex];
                    int destYStart = GetYStart(destBitmap.Height, destLineIndex);
                    int lineHeight = GetLineHeight(destBitmap.Height);
                    // Each band here is exactly one line height tall, so leftover rows at the
                    // bottom keep the background colour.
                    Rectangle destRect = new Rectangle(0, destYStart, destBitmap.Width, lineHeight);
                    Rectangle nativeImageRect = new Rectangle(0, 0,
                        image.Width, image.Height);
                    ResizePartialBitmapIntoPartialBitmap(ref destBitmap, destRect, image, nativeImageRect);
                    destLineIndex++;
                }
            }
        }
    }
}
