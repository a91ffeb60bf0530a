using System;
using System.Drawing;
using System.Drawing.Imaging;
using Brirero.ImageProcessing;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Summary description for Image.
	/// </summary>
	public class Image
	{
		#region Creating a similar image and copying image data

		/// <summary>
		/// Creates a blank copy of an instance of Bitmap. The copy has the same width,
		/// height, resolution, pixelformat and palette.
		/// </summary>
		/// <param name="src">The bitmap on which to base the blank copy.</param>
		/// <returns></returns>
		static public Bitmap BlankCopy(
			Bitmap src)
		{
			Bitmap dst = new Bitmap(src.Width, src.Height, src.PixelFormat);
			// Only 1bpp and 8bpp indexed formats get the palette; other formats keep the default
			// map of the new bitmap.
			CopyColorMap(src, dst);
			// Under Mono a new bitmap has 0 dpi, which SetResolution refuses.
			if (src.HorizontalResolution > 0 && src.VerticalResolution > 0)
				dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);

			return dst;
		}

		/// <summary>
		/// Creates a blank bitmap with the same width, height and pixelformat as the
		/// given bitmap data.
		/// </summary>
		/// <param name="src">The bitmap data on which to base the blank copy.</param>
		/// <returns></returns>
		static public Bitmap BlankCopy(
			BitmapData src)
		{
			return new Bitmap(src.Width, src.Height, src.PixelFormat);
		}

		/// <summary>
		/// Returns a copy of this instance of Bitmap. The copy has the same width, height,
		/// pixelformat, resolution and palette.
		/// </summary>
		/// <returns></returns>
		static public Bitmap Copy(
			Bitmap src)
		{
			Bitmap dst = new Bitmap(src.Width, src.Height, src.PixelFormat);
			Copy(src, dst);
			// Set resolution to (perhaps) the same as in srcBitmap. 
			if (src.HorizontalResolution > 0 && src.VerticalResolution > 0)
				dst.SetResolution(src.HorizontalResolution, src.VerticalResolution);
			return dst;
		}

		/// <summary>
		/// Copy the pixel data and paletted into the destination bitmap. The source and
		/// destination bitmaps must be the same size and format.
		/// </summary>
		/// <param name="source"></param>
		/// <param name="destination"></param>
		static public void Copy(Bitmap source, Bitmap destination)
		{
			CopyData(source, destination);
			CopyColorMap(source, destination);
		}

		/// <summary>
		/// Copy the pixel data from source bitmap to destination bitmap. Both bitmaps must be of
		/// the same width, height and pixelformat. 
		/// </summary>
		/// <param name="srcBitmap"></param>
		/// <param name="dstBitmap"></param>
		static public void CopyData(Bitmap srcBitmap, Bitmap dstBitmap)
		{
			Rectangle r = new Rectangle(0, 0, srcBitmap.Width, srcBitmap.Height);
			BitmapData src = srcBitmap.LockBits(r, ImageLockMode.ReadOnly, srcBitmap.PixelFormat);
			// The destination is locked with the source rectangle, so it must be at least as large
			// as the source or LockBits throws.
			BitmapData dst = dstBitmap.LockBits(r, ImageLockMode.WriteOnly, dstBitmap.PixelFormat);

			CopyData(src, dst);

			// Unlock happens only on the normal path; an exception in the copy leaves both bitmaps
			// locked.
			srcBitmap.UnlockBits(src);
			dstBitmap.UnlockBits(dst);
		}

		/// <summary>
		/// Copy the pixel data from srcBitmapData to dstBitmapData. Both BitmapData instances must
		/// point to an array of the same total amount of bytes.
		/// </summary>
		/// <param name="srcBitmapData"></param>
		/// <param name="dstBitmapData"></param>
		unsafe static public void CopyData(BitmapData srcBitmapData, BitmapData dstBitmapData)
		{
			// Sizes are compared as Height * Stride, so two bitmaps of different width or format
			// can still match if their buffers are equally long. On a mismatch nothing is copied
			// and no error is raised.
			int size = srcBitmapData.Height * srcBitmapData.Stride;
			if (size == (dstBitmapData.Height * dstBitmapData.Stride))
			{
				Util.CopyMemory(dstBitmapData.Scan0.ToPointer(), srcBitmapData.Scan0.ToPointer(), size);
			}
		}

		/// <summary>
		/// If PixelFormat is 8bppIndexed, 4bppIndexed or 1bppIndexed, copy the palette to the destination.
		/// </summary>
		/// <param name="srcBitmap"></param>
		/// <param name="dstBitmap"></param>
		static public void CopyColorMap(Bitmap srcBitmap, Bitmap dstBitmap)
		{
			if (srcBitmap.PixelFormat == PixelFormat.Format8bppIndexed ||
				srcBitmap.PixelFormat == PixelFormat.Format4bppIndexed ||
				srcBitmap.PixelFormat == PixelFormat.Format1bppIndexed)
			{
				// The Palette getter returns a copy, so assigning it to the destination gives it
				// its own palette.
				dstBitmap.Palette = srcBitmap.Palette;
			}
		}

		#endregion Creating a similar image and copying image data

		#region Array conversion

		/// <summary>
		/// Clamps to 0..255 before rounding, so out-of-range values saturate instead of wrapping in
		/// the byte cast. For example, -3.2 gives 0, 254.6 gives 255 and 300 gives 255.
		/// </summary>
		static public byte ToByte(double pixel)
		{
			if ((pixel < 0) || (pixel > 255))
			{
				if (pixel < 0)
				{
					pixel = 0;
				}
				else
				{
					pixel = 255;
				}
			}

			return (byte) Math.Round(pixel);
		}

		/// <summary>
		/// Integer counterpart of the clamp; 256 gives 255 and -1 gives 0.
		/// </summary>
		static public byte ToByte(int pixel)
		{
			if ((pixel < 0) || (pixel > 255))
			{
				if (pixel < 0)
				{
					pixel = 0;
				}
				else
				{
					pixel = 255;
				}
			}

			return (byte)pixel;
		}

		/// <summary>
		/// Creates a (sub)sample (by chosing each subsample-th pixel) from an image.
		/// </summary>
		/// <param name="srcImg"></param>
		/// <param name="subsample"></param>
		/// <returns></returns>
		public unsafe static double[][,] ToArray(Bitmap srcImg, int subsample)
		{
			// Integer division drops any trailing pixels that do not fill a whole block. For
			// example, width 101 with subsample 4 gives 25 columns. A subsample of 0 throws
			// DivideByZeroException.
			int width = (int)(srcImg.Width / subsample);
			int height = (int)(srcImg.Height / subsample);
			double[][,] res = null;

			Rectangle rect = new Rectangle(0, 0, srcImg.Width, srcImg.Height);

			// Only 24bppRgb and 8bppIndexed are handled; any other format returns null.
			switch (srcImg.PixelFormat)
			{
				case PixelFormat.Format24bppRgb:
				{
					double[,] aR = new double[height,width];
					double[,] aG = new double[height,width];
					double[,] aB = new double[height,width];
					res = new double[3][,];
					res[0] = aR;
					res[1] = aG;
					res[2] = aB;
					int[] pixel = new int[3];	
					double[] rgbPixel = new double[3]; 		

					BitmapData srcData = 
						srcImg.LockBits(rect, 
						ImageLockMode.ReadOnly, 
						PixelFormat.Format24bppRgb);
					byte *pSrc = (byte *)srcData.Scan0.ToPointer();
					int stride = srcData.Stride; 

					// Copy the arrays: one row at a time
					for (int y = 0; y < height; y += 1)
					{
						// Each sample is taken at the centre of its subsample block. For example,
						// with subsample 4 row y reads source row 4y + 2, starting at column 2,
						// which is byte offset 6.
						byte *pSrcRow = pSrc + 
							(y * subsample + subsample / 2) * stride + 
							(subsample / 2) * 3;
						for (int x = 0; x < width; x += 1)
						{
							Image24.GetPixel(pSrcRow, pixel);

							// Convert to linear RGB and store.
							ColorUtil.GammaRGBToRGB(pixel, rgbPixel);
							aR[y, x] = rgbPixel[0];
							aG[y, x] = rgbPixel[1];
							aB[y, x] = rgbPixel[2];

							// Advances one block, three bytes per pixel.
							pSrcRow += (subsample * 3);
						} //for x
					} //for y
					srcImg.UnlockBits(srcData);
					break;
				}
				case PixelFormat.Format8bppIndexed:
				{
					double[,] aL = new double[height,width];
					res = new double[1][,];
					res[0] = aL;
					BitmapData srcData = 
						srcImg.LockBits(rect, 
						ImageLockMode.ReadOnly, 
						PixelFormat.Format8bppIndexed);
					byte *pSrc = (byte *)srcData.Scan0.ToPointer();
					int stride = srcData.Stride; 

					// Copy the arrays: one row at a time
					for (int y = 0; y < height; y += 1)
					{
						byte *pSrcRow = pSrc + 
							(y * subsample + subsample / 2) * stride + 
							subsample / 2;
						for (int x = 0; x < width; x += 1)
						{
							// Raw 8-bit values are scaled to 0..1. The palette is not consulted,
							// so this is only grey if the palette is an identity grey ramp.
							aL[y, x] = *pSrcRow / 255f;
							pSrcRow += subsample;
						} //for x
					} //for y
					srcImg.UnlockBits(srcData);

					break;
				}
			} //switch

			return res;
		}

		/// <summary>
		/// Creates an image from an array of doubles (normalized and multiplied by 255).
		/// </summary>
		/// <param name="RGBData"></param>
		/// <returns></returns>
		public unsafe static Bitmap FromArray(double[][,] RGBData)
		{
			// This placeholder is returned unchanged when the array count is neither 1 nor 3.
			Bitmap srcImg = new Bitmap(1, 1);
			int x, y, offset, width, height;
			byte *pDest;
			Rectangle rect;
			BitmapData destData;

			switch (RGBData.GetLength(0))
			{
				case 1:
				{
					// Grayscale
					double[,] L = RGBData[0];
					width = L.GetLength(1);
					height = L.GetLength(0);
					rect = new Rectangle(0, 0, width, height);
					// A new 8bppIndexed bitmap has a default palette that is not a grey ramp, so
					// a linear grey ramp is set below, the one ToArray reads these values with.
					srcImg = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
					destData = srcImg.LockBits(rect, 
						ImageLockMode.WriteOnly, 
						PixelFormat.Format8bppIndexed);
					pDest = (byte *)destData.Scan0.ToPointer();
					offset = destData.Stride;

					//Copy
					for (y = 0; y < height; y += 1)
					{
						byte *pDestRow = pDest + y * offset;
						for (x = 0; x < width; x += 1)
						{
							*pDestRow = Image.ToByte(L[y, x] * 255);
							pDestRow += 1;
						} //for x
					} //for y
					srcImg.UnlockBits(destData);
					Image8.SetColorMap(srcImg, Image8.ColorMapType.GrayLinear);

					break;
				}
				case 3:
				{
					// Colored: assume the double values are linear RGB values.
					double[,] R = RGBData[0];
					double[,] G = RGBData[1];
					double[,] B = RGBData[2];
					width = R.GetLength(1);
					// Width and height come from R alone; G and B must have at least the same
					// dimensions.
					height = R.GetLength(0);
					rect = new Rectangle(0, 0, width, height);
					srcImg = new Bitmap(width, height, PixelFormat.Format24bppRgb);

					int[] pixelGammaRGB = new int[3];
					double[] pixelRGB = new double[3];
					destData = srcImg.LockBits(rect, 
						ImageLockMode.WriteOnly, 
						PixelFormat.Format24bppRgb);
					pDest = (byte *)destData.Scan0.ToPointer();
					offset = destData.Stride;

					//Copy
					for (y = 0; y < height; y += 1)
					{
						byte *pDestRow = pDest + y * offset;
						for (x = 0; x < width; x += 1)
						{
							// Linear RGB values to gamma corrected RGB
							pixelRGB[0] = R[y, x];
							pixelRGB[1] = G[y, x];
							pixelRGB[2] = B[y, x];
							ColorUtil.RGBToGammaRGB(pixelRGB, pixelGammaRGB);
							Image24.SetPixel(pDestRow, pixelGammaRGB);

							pDestRow += 3;
						} //for x
					} //for y
					srcImg.UnlockBits(destData);

					break;
				}
			}

			return srcImg;
		}

		#endregion //Array conversion

		#region Crop and Resize

		static public Bitmap Crop(Bitmap srcImg, Rectangle cropRectangle)
		{
			Geometry.Crop op = new Geometry.Crop(cropRectangle);
			return op.Apply(srcImg);
		}

		/// <summary>
		/// Each dimension is rounded separately, so the aspect ratio can shift by up to half a
		/// pixel. For example, 0.5 * 101 = 50.5 rounds to 50 under banker's rounding.
		/// </summary>
		static public Bitmap Resize(Bitmap oBitmapIn, double fScale)
		{
			Size szNew = new Size(
				(int)Math.Round(fScale * oBitmapIn.Width), 
				(int)Math.Round(fScale * oBitmapIn.Height));

			return Resize(oBitmapIn, szNew);
		}

		/// <summary>
		/// Resize a bitmap image to another size.
		/// </summary>
		/// <param name="srcImg"></param>
		/// <param name="outputSize"></param>
		/// <returns></returns>
		static public Bitmap Resize(Bitmap srcImg, Size outputSize)
		{
			Geometry.Resize op = new Geometry.Resize(outputSize);
			return op.Apply(srcImg);
		}

		#endregion //Crop and Resize
	}
}
