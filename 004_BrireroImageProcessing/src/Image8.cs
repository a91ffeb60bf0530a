using System;
using System.Drawing;
using System.Drawing.Imaging;
using Brirero.ImageProcessing;

namespace Brirero.ImageProcessing
{
	/// <summary>Manipulate pixels in a 8-bit greyscale image</summary>
	public class Image8
	{

		/// <summary>Create a new 8-bit image</summary>
		/// <param name="source">Size and resolution source image</param>
		/// <returns>A new blank image of a specified width and height</returns>
		public static Bitmap FromImage(Bitmap source)
		{
			// The new bitmap copies only size and resolution. Its pixels and palette keep the GDI+
			// defaults, not the source contents.
			Bitmap destination = new Bitmap(source.Width,source.Height, PixelFormat.Format8bppIndexed);
			if (source.HorizontalResolution > 0 && source.VerticalResolution > 0)
				destination.SetResolution(source.HorizontalResolution, source.VerticalResolution);

			return destination;
		}


		/// <summary>Set a particular pixel in an 8-bit image</summary>
		/// <param name="x">Column of the pixel to set</param>
		/// <param name="y">Row of the pixel to set</param>
		/// <param name="pixel">New value of the pixel</param>
		/// <param name="pixel0">Pointer to the first pixel in the image</param>
		/// <param name="stride">Stride of the image</param>
		public unsafe static void SetPixel(byte* pixel0, int stride, int x, int y, byte pixel)
		{
			// In 8bpp data one byte is one pixel, so the offset is y*stride + x. The stride can be
			// larger than the width because of row padding.
			byte* pCurrent = pixel0 + y * stride + x;
			*pCurrent = pixel;


		}


		/// <summary>Set a particular pixel in an 8-bit image</summary>
		/// <param name="bitmapData">The bitmapdata of the image</param>
		/// <param name="x">Column of the pixel to set</param>
		/// <param name="y">Row of the pixel to set</param>
		/// <param name="pixel">New value of the pixel</param>
		public unsafe static void SetPixel(BitmapData bitmapData, int x, int y, byte pixel)
		{
			IntPtr ptr = bitmapData.Scan0;
			byte* pixel0 = (byte*)ptr.ToPointer();

			SetPixel(pixel0, bitmapData.Stride, x, y, pixel);
		}


		/// <summary>Set a particular pixel in an 8-bit image</summary>
		/// <param name="x">Column of the pixel to set</param>
		/// <param name="y">Row of the pixel to set</param>
		/// <param name="pixel">New value of the pixel</param>
		/// <param name="oBitmap">Image in which the pixel is set</param>
		/// <exception cref="ArgumentException">If the pixelformat is wrong</exception>
		public static void SetPixel(Bitmap oBitmap, int x, int y, byte pixel)
		{

			Rectangle rectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			// Locking and unlocking for a single pixel is costly. Callers that touch many pixels
			// should lock once and use the pointer overloads.
			BitmapData bitmapData = oBitmap.LockBits(rectangle, ImageLockMode.ReadWrite, PixelFormat.Format8bppIndexed);

			SetPixel(bitmapData, x, y, pixel);

			oBitmap.UnlockBits(bitmapData);
		}


		/// <summary>Get a pixel of an 8-bit image</summary>
		/// <param name="x">Column of the pixel</param>
		/// <param name="y">Row of the pixel</param>
		/// <param name="pixel0">Pointer to the first pixel in the image</param>
		/// <param name="stride">Stride of the image</param>
		/// <returns>Pixel at the x-y position</returns>
		public unsafe static byte GetPixel(byte* pixel0, int stride, int x, int y)
		{
			byte* pCurrent = pixel0 + y * stride + x;
			return *pCurrent;
		}


		/// <summary>Get a particular pixel in an 8-bit image</summary>
		/// <param name="bitmapData">The bitmapdata of the image</param>
		/// <param name="x">Column of the pixel to set</param>
		/// <param name="y">Row of the pixel to set</param>
		/// <returns>Pixel of the image</returns>
		public unsafe static byte GetPixel(BitmapData bitmapData, int x, int y)
		{
			IntPtr ptr = bitmapData.Scan0;

			byte* pixel0 = (byte*)ptr.ToPointer();

			return GetPixel(pixel0, bitmapData.Stride, x, y);
		}


		/// <summary>Get a pixel in an 8 bit image</summary>
		/// <param name="x">Column of the pixel</param>
		/// <param name="y">Row of the pixel</param>
		/// <param name="oBitmap">Image from which the pixel is retrieved</param>
		public static byte GetPixel(Bitmap oBitmap, int x, int y)
		{

			Rectangle rectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData bitmapData = oBitmap.LockBits(rectangle, ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed);
			byte pixel = GetPixel(bitmapData, x, y);
			oBitmap.UnlockBits(bitmapData);

			return pixel;
		}


		/// <summary>Get the maximum value if the neighbourhood is defined by the structuring element SE</summary>
		public unsafe static byte NeighbourhoodMaximum(byte* pixel0, int stride, int x, int y,
			Point[] se, int width, int height)
		{
			// Starting from 0, the lowest possible byte, so any in-bounds pixel replaces it.
			byte maximum = 0;

			byte pixel;

			foreach(Point ptSE in se)
			{
				int newX = x+ptSE.X;
				int newY = y+ptSE.Y;

				if(newX >= 0 && newX < width && newY >= 0 && newY < height)
				{
					pixel = GetPixel(pixel0, stride, newX ,newY);
					if(pixel > maximum)
						maximum = pixel;
				}
			}

			return maximum;
		}


		/// <summary>Get the minimum value if the neighbourhood is defined by the structuring element SE</summary>
		public unsafe static byte NeighbourhoodMinimum(byte* pixel0, int stride, int x, int y,
			Point[] se, int width, int height)
		{
			byte minimum = 255;

			byte pixel;

			foreach(Point ptSE in se)
			{
				int newX = x+ptSE.X;
				int newY = y+ptSE.Y;

				if(newX >= 0 && newX < width && newY >= 0 && newY < height)
				{
					pixel = GetPixel(pixel0, stride, newX ,newY);
					if(pixel < minimum)
						minimum = pixel;
				}
			}

			return minimum;
		}


		/// <summary>Fill an image with a particular value</summary>
		/// <param name="byValue">Value that the image must be filled with</param>
		/// <param name="oBitmap">Image that will be filled</param>
		/// <exception cref="ArgumentException">If the pixelformat is wrong</exception>
		public unsafe static void Fill(Bitmap oBitmap, byte byValue)
		{


			// Only 8bpp images are accepted, because the loop writes one byte per pixel.
			if(oBitmap.PixelFormat != PixelFormat.Format8bppIndexed) 
				throw new ArgumentException("This method only works for 8-bit images",
					"Image8.Fill");

			Rectangle rectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData bitmapData = oBitmap.LockBits(rectangle, ImageLockMode.WriteOnly, oBitmap.PixelFormat); 

			long pixel0 = bitmapData.Scan0.ToInt64();
			byte* pixel;

			// The loop rebuilds the row pointer from the stride on every line, so the padding
			// bytes at the end of each row are never written.
			for(int y = 0; y < bitmapData.Height; y++)
			{
				pixel = (byte*)(pixel0 + y * bitmapData.Stride);
				for(int x = 0; x < bitmapData.Width; x++)
				{
					*(pixel) = byValue;

					pixel++;
				}
			}

			oBitmap.UnlockBits(bitmapData);
		}


		/// <summary>Fill an image with a particular value, if the nonzero pixel values of
		/// the mask are set</summary>
		/// <param name="value">Value that the image must be filled with</param>
		/// <param name="image">Image that will be filled</param>
		/// <exception cref="ArgumentException">If the pixelformat is wrong</exception>
		public unsafe static void Fill(Bitmap image, Bitmap mask, byte value)
		{

			if(image.PixelFormat != PixelFormat.Format8bppIndexed) 
				throw new ArgumentException("This method only works for 8-bit images",
					"Image8.Fill");
			if(mask.PixelFormat != PixelFormat.Format1bppIndexed)
				throw new ArgumentException("Mask must be 1 bit / pixel", "Image8.Fill");


			Rectangle rectangle = new Rectangle(0, 0, image.Width, image.Height);
			BitmapData imageMap = image.LockBits(rectangle,
				ImageLockMode.WriteOnly,
				 image.PixelFormat);

			byte* pixel = (byte*)imageMap.Scan0.ToPointer();

			BitmapData maskMap = mask.LockBits(rectangle,
				ImageLockMode.ReadOnly,
				PixelFormat.Format1bppIndexed);

			byte* pixelMask = (byte*)maskMap.Scan0.ToPointer();

			for(int y = 0; y < imageMap.Height; y++)
			{
				byte* pixel0 = pixel + y*imageMap.Stride;
				for(int x = 0; x < imageMap.Width; x++)
				{
					// Only set mask bits change the image; cleared bits leave the existing pixel
					// value.
					if(Image1.GetPixel(pixelMask, maskMap.Stride, x, y))
					{
						*(pixel0) = value;
					}
					pixel0++;
				}
			}

			image.UnlockBits(imageMap);
			mask.UnlockBits(maskMap);
		}


		/// <summary>Fill an image with a particular value, within a region</summary>
		/// <param name="value">Value that the image must be filled with</param>
		/// <param name="image">Image that will be filled</param>
		/// <exception cref="ArgumentException">If the pixelformat is wrong</exception>
		public unsafe static void Fill(Bitmap image, Region rgn, byte value)
		{

			if(image.PixelFormat != PixelFormat.Format8bppIndexed) 
				throw new ArgumentException("This method only works for 8-bit images",
					"Image8.Fill");


			Rectangle rectangle = new Rectangle(0, 0, image.Width, image.Height);
			// The scan is limited to the region's bounding box, and each pixel is then tested for
			// membership in the region.
			Rectangle rgnRect = Regions.GetBounds(image, rgn);
			BitmapData imageMap = image.LockBits(rectangle,
				ImageLockMode.WriteOnly,
				 image.PixelFormat);

			byte* pixel = (byte*)imageMap.Scan0.ToPointer();

			for(int y = rgnRect.Top; y < rgnRect.Bottom; y++)
			{
				byte* pixel0 = pixel + y*imageMap.Stride +
					rgnRect.Left;
				for(int x = rgnRect.Left; x < rgnRect.Right; x++)
				{
					// The region is hit-tested at each integer pixel coordinate.
					if(rgn.IsVisible((float)x,(float)y))
					{
						*(pixel0) = value;
					}
					pixel0++;
				}
			}

			image.UnlockBits(imageMap);
		}


		/// <summary>Extract the pixels from an image with a certain graylevel</summary>
		/// <param name="oBitmap">Image to extract the mask from</param>
		/// <param name="sValue">Graylevel of the mask that will be extracted</param>
		/// <returns>A mask containing 1's if the source pixel graylevel is equal to sValue;
			/// 0 otherwise</returns>
		public unsafe static Bitmap Extract(Bitmap oBitmap, short sValue)
		{
			if(oBitmap.PixelFormat == PixelFormat.Format8bppIndexed)
			{
				// sValue is cast to a byte, so values outside 0..255 wrap, e.g. 256 matches pixels
				// of value 0.
				byte value = (byte) sValue;

				Rectangle rectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
				// A new 1bpp bitmap starts with every bit cleared, so only matching pixels need to
				// be set.
				Bitmap oMask = new Bitmap(oBitmap.Width, oBitmap.Height, PixelFormat.Format1bppIndexed);

				BitmapData maskData = oMask.LockBits(rectangle,
					ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed); 
				long pMask = maskData.Scan0.ToInt64();

				BitmapData bitmapData = oBitmap.LockBits(rectangle,
					ImageLockMode.ReadOnly, oBitmap.PixelFormat); 
				long pSource = bitmapData.Scan0.ToInt64();


				byte* pCurrentMask  = (byte*)pMask;

				byte* pCurrentLine;

				for (int y=0;y<bitmapData.Height;y++)
				{
					pCurrentLine			= (byte*)(pSource + y*bitmapData.Stride);

					for(int x=0;x<bitmapData.Width;x++)
					{
						if (*(pCurrentLine)==value)
						{
							Image1.SetPixel(pCurrentMask, maskData.Stride, x,y,true);
						}
						pCurrentLine++;


					}
				}

				oBitmap.UnlockBits(bitmapData);
				oMask.UnlockBits(maskData);

				return oMask;
			}
			else
			{
				throw new ArgumentException("This method only works for 8-bit masks");
			}
		}




		/// <summary>Enumeration of the supported color maps</summary>
		public enum ColorMapType
		{
			/// <summary>The color map should contain a uniform perceptual ramp</summary>
			GrayUniform = 0,
			/// <summary>The color map should contain a linear ramp in RGB color</summary>
			GrayLinear = 1,
			/// <summary>The color map should contain a gamma corrected ramp in RGB color</summary>
			GrayGammaCorrected = 2,
			/// <summary>The color map should contain a perceptual ramp in 3 parts with the first from black to red, the second from red to yellow and the last from yellow to white</summary>
			BlackRedYellowWhite = 3,
		}



		/// <summary>Set the color map of the image. </summary>
		/// <param name="oBitmap">Image to set</param>
		/// <param name="iPaletteType">Color map to use on the image</param>
		public static void SetColorMap(Bitmap oBitmap, Image8.ColorMapType iPaletteType)
		{
			// The BlackRedYellowWhite ramp is split into segments of 96 entries: 0..95 black to
			// red, 96..191 red to yellow, 192..255 yellow to white.
			int i, iStep	= 96;
			int [] sRGB2	= new int[3];
			double [] sRGB;
			double [] CIELab;
			// The palette property returns a copy, so the changes only take effect when it is
			// assigned back to the bitmap.
			ColorPalette oPalette = oBitmap.Palette;

			// Other formats return silently without changing the palette.
			if(oBitmap.PixelFormat != System.Drawing.Imaging.PixelFormat.Format8bppIndexed) return;

			switch(iPaletteType)
			{
				case ColorMapType.GrayUniform:
					sRGB		= new double[3];
					CIELab		= new double[3];

					for(i=0;i<256;i++)
					{
						// L* runs from 0 up to 99.6 (255*100/256), so the top entry is just below
						// pure white.
						CIELab[0]	= (double)i*100/256;
						ColorUtil.CIELabTosRGB		(CIELab, sRGB);
						ColorUtil.RGBToGammaRGB		(sRGB, sRGB2);

						oPalette.Entries[i]= Color.FromArgb(sRGB2[0], sRGB2[1], sRGB2[2]);
					}
					oBitmap.Palette = oPalette;
					break;
				case ColorMapType.GrayLinear:
					for(i=0;i<256;i++)
					{
						oPalette.Entries[i]= Color.FromArgb(i, i, i);
					}
					oBitmap.Palette = oPalette;
					break;
				case ColorMapType.GrayGammaCorrected:
					for(i=0;i<256;i++)
					{
						// Dividing by 256 means entry 255 maps to 0.996 before gamma encoding, not
						// 1.0.
						sRGB		= new double[]{ (double)i/256, (double)i/256, (double)i/256};
						ColorUtil.RGBToGammaRGB		(sRGB, sRGB2);

						oPalette.Entries[i]= Color.FromArgb(sRGB2[0], sRGB2[1], sRGB2[2]);
					}
					oBitmap.Palette = oPalette;
					break;
				case ColorMapType.BlackRedYellowWhite:
					for(i=0;i<256;i++)
					{
						if(i < iStep)
						{
							// For example, entry 48 gets red = round(255*48/96) = 128.
							sRGB2[0]= (int)Math.Round(255.0*(i)/iStep);
							sRGB2[1]= 0;
							sRGB2[2]= 0;
	
						}
						else if (i >= iStep && i < 2*iStep)
						{
							sRGB2[0]= 255;
							sRGB2[1]= (int)Math.Round(255.0*(i-iStep)/iStep);
							sRGB2[2]= 0;
						}
						else
						{
							sRGB2[0]= 255;
							sRGB2[1]= 255;
							// The last segment has 255-192 = 63 steps, so entry 255 reaches blue =
							// 255 (white).
							sRGB2[2]= (int)Math.Round(255.0*(i-2*iStep)/(255-2*iStep));
						}

						oPalette.Entries[i]= Color.FromArgb(sRGB2[0], sRGB2[1], sRGB2[2]);
					}
					oBitmap.Palette = oPalette;
					break;

			}

		}




		/// <summary>Counts the number of pixels equal to byValue</summary>
		/// <param name="byValue">Desired pixel value</param>
		/// <param name="oBitmap">Image to count the number of pixels in</param>
		/// <returns>The number of pixels equal to byValue</returns>
		public unsafe static int CountPixels(Bitmap oBitmap, byte byValue)
		{
			// The count compares raw palette indices, not the colours they map to.
			if(oBitmap.PixelFormat != System.Drawing.Imaging.PixelFormat.Format8bppIndexed) 
				throw new ArgumentException("This method only works for 8-bit masks");

			Rectangle rectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData bitmapData = oBitmap.LockBits(rectangle,
				ImageLockMode.ReadOnly, oBitmap.PixelFormat); 

			long pixel0 = bitmapData.Scan0.ToInt64();
			byte* pixel;

			int n = 0;

			// Padding at the end of each row is skipped because the row pointer is rebuilt from
			// the stride.
			for(int y = 0; y < bitmapData.Height; y++)
			{
				pixel = (byte*)(pixel0 + y*bitmapData.Stride);
				for(int x = 0; x < bitmapData.Width; x++)
				{
					if(*pixel == byValue)
						n++;

					pixel++;
				}
			}

			oBitmap.UnlockBits(bitmapData);

			return n;
		}


		/// <summary>Convert an image to a region.</summary>
		/// <param name="oMask">Image to convert to a region</param>
		/// <param name="sDesiredPixelValue">Desired pixel value</param>
		/// <returns>A region containing all pixels with value equal to sDesiredPixelValue</returns>
		public unsafe static Region ToRegion(Bitmap oMask, short sDesiredPixelValue)
		{
			// A 1x1 rectangle is reused for every matching pixel, so the region is built as a
			// union of unit squares. This is slow for large masks.
			Rectangle r = new Rectangle(0,0,1,1);

			switch(oMask.PixelFormat)
			{
				case PixelFormat.Format8bppIndexed:
					Region rgn = new Region();
					rgn.MakeEmpty();

					BitmapData bitmapData = oMask.LockBits(
						new Rectangle(0, 0, oMask.Width, oMask.Height),
						ImageLockMode.ReadOnly, PixelFormat.Format8bppIndexed);

					long pSource = bitmapData.Scan0.ToInt64();

					byte* pCurrentLine;

					// The desired value is cast to a byte for 8bpp data, so values above 255 wrap.
					// The 16bpp path compares the full short value.
					byte pixelValue = (byte) sDesiredPixelValue;

					for (int y=0;y<bitmapData.Height;y++)
					{
						pCurrentLine	= (byte*)(pSource + y*bitmapData.Stride);

						for(int x=0;x<bitmapData.Width;x++)
						{
							if(*pCurrentLine == pixelValue)
							{
								r.X = x;
								r.Y = y;
								rgn.Union(r);
							}

							pCurrentLine ++;
						}
					}

					oMask.UnlockBits(bitmapData);

					return rgn;

				// 16-bit greyscale data is read as two bytes per pixel.
				case PixelFormat.Format16bppGrayScale:
					rgn = new Region();
					rgn.MakeEmpty();

					bitmapData = oMask.LockBits(
						new Rectangle(0, 0, oMask.Width, oMask.Height),
						ImageLockMode.ReadOnly, PixelFormat.Format16bppGrayScale);

					pSource = bitmapData.Scan0.ToInt64();

					short* pCurrentLineS;

					for (int y=0;y<bitmapData.Height;y++)
					{
						pCurrentLineS	= (short*)(pSource + y*bitmapData.Stride);

						for(int x=0;x<bitmapData.Width;x++)
						{
							if(*pCurrentLineS == sDesiredPixelValue)
							{
								r.X = x;
								r.Y = y;
								rgn.Union(r);
							}

							pCurrentLineS ++;
						}
					}

					oMask.UnlockBits(bitmapData);

					return rgn;

			}
			// Reached for every pixel format other than 8bpp indexed and 16bpp greyscale.
			throw new ArgumentException("This method only works for 8-bit or 16-bit masks",
				"Masks.ToRegion");
		}
	}
}
