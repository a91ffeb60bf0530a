/*
 * Reads, writes and analyses 1-bit-per-pixel masks held in GDI+ bitmaps, where a set bit means the
 * pixel is ON. Pixel access goes through GetPixel and SetPixel, which turn (x, y) into the byte at
 * y * stride + x / 8 and a bit counted from the high end. The scanning loops instead keep a
 * running byte pointer and a bit index from 0 to 7, and move the pointer on after bit 7. Each
 * Bitmap overload locks the bits, hands the BitmapData to a worker and unlocks it afterwards.
 * Border tracing shares two scratch masks: TrackBorder marks visited contour points in one and
 * examined background neighbours in the other, which is padded by a pixel on every side, and the
 * object scan reads both back.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{

	public class Image1
	{
		/* 
		 * Create an image that has the same size and resolution as the given source image,
		 * but can contain only black and white.
		 */
		public static Bitmap FromImage(Bitmap source)
		{
			// The new bitmap keeps the default palette of a fresh 1-bit image, and SetColorMap can
			// replace it. Resolution is copied only when both values are positive, so a source
			// that reports zero keeps the default.
			Bitmap bmp;

			bmp = new Bitmap(source.Width, source.Height, PixelFormat.Format1bppIndexed);
			if (source.HorizontalResolution > 0 && source.VerticalResolution > 0)
				bmp.SetResolution(source.HorizontalResolution, source.VerticalResolution);
			return bmp;
		}


		#region Bits Manipulation
		//---------------------------------------------------------------------
		// Bits Manipluation Stuff
		//---------------------------------------------------------------------
		//
		// GetPixel function
		// 
		// Parameters (all overloaded)
		//	BitmapData:			bitmapData (contains startaddress of bits, height and width)
		//	Byte pointer:		byBitplane or byBitPlane
		//  int:				iStride (width of 1 line in the bitplane in bytes)
		//	int:				x and y coordinates
		//	int :				remainder (position of the bit within a byte)
		//
		//---------------------------------------------------------------------
		//
		// SetPixel function
		// 
		// Extra parameter:
		// bool:				bOn (true or false)
		// 
		//---------------------------------------------------------------------
		//
		// NeighbourhoodMaximum function
		//
		// Parameters
		// Byte pointer:		pixel0
		// int:					stride
		// int:					x and y coordinates
		// Point[]:				se (Structuring Element)
		// int:					width and height
		//
		//---------------------------------------------------------------------
		//

		public static unsafe bool GetPixel(BitmapData bitmapData, int x, int y)
		{
			// Scan0 is the first byte of row 0. The offset y * Stride + x / 8 picks the byte and x
			// % 8 picks the bit, so x = 10, y = 2 with stride 4 reads byte 9, bit 2.
			IntPtr ptrFirstPixel = bitmapData.Scan0;
			return GetPixel((byte*)ptrFirstPixel.ToPointer() + y * bitmapData.Stride + x / 8, x % 8);
		}
		public static unsafe bool GetPixel(byte *byBitplane, int iStride, int x, int y)
		{
			// Uses the same addressing as the BitmapData overload, for callers that already hold
			// the base pointer and stride, as the tracing and edge scans do.
			return GetPixel(byBitplane + y * iStride + x / 8, x % 8); 
		}
		public static unsafe bool GetPixel(byte* byBitPlane, int remainder)
		{
			// Bit 0 is the high bit of the byte, so remainder 2 tests the mask 128 >> 2 = 0x20.
			// Callers keep remainder in the range 0 to 7.
			if ((*byBitPlane & (128 >> (remainder))) > 0)
				return true;
			else
				return false;
		}

		public static unsafe void SetPixel(BitmapData bitmapData, int x, int y, bool bOn)
		{
			IntPtr ptrFirstPixel = bitmapData.Scan0;
			// Writes through the same byte and bit addressing that GetPixel reads, so the two
			// agree on which pixel is meant.
			SetPixel((byte*)ptrFirstPixel.ToPointer() + y * bitmapData.Stride + x / 8, x % 8, bOn);
		}
		public static unsafe void SetPixel(byte* byBitPlane, int iStride, int x, int y, bool bOn)
		{
			SetPixel(byBitPlane + y * iStride + x / 8, x % 8, bOn);
		}
		public static unsafe void SetPixel(byte* byBitPlane, int iRemainderX, bool bOn)
		{
			// Setting ORs the mask in, and clearing ANDs with its complement, so the other seven
			// pixels in the byte stay as they were.
			byte byMask = (byte)(0x80 >> (iRemainderX));
			if (bOn)
				*byBitPlane = (byte)(*byBitPlane | byMask);
			else
				*byBitPlane = (byte)(*byBitPlane & (~byMask));
		}

		public static unsafe void UpdateRemainderAndRunningPointers(
			ref int remainder, ref byte* ptr1)
		{
			// Advances the bit index along a row. After bit 7 it wraps to 0 and the pointer moves
			// to the next byte, matching the inline stepping in the scan loops.
			if (remainder == 7)
			{
				remainder = 0;
				ptr1++;
			}
			else
				remainder++;
		}

		public static unsafe void UpdateRemainderAndRunningPointers(
			ref int remainder, ref byte* ptr1, ref byte* ptr2)
		{
			// Does the same stepping for two rows walked side by side, with both pointers moving
			// together at the byte boundary.
			if (remainder == 7)
			{
				remainder = 0;
				ptr1++;
				ptr2++;
			}
			else
				remainder++;
		}

		public static unsafe bool NeighbourhoodMaximum( 
			byte *pixel0, int stride, int x, int y, Point[] se, int width, int height)
		{
			// Places the structuring element at (x, y) by adding each offset to the centre, and
			// skips offsets that land outside width by height. The first in-range ON pixel ends
			// the search with true. An empty element, or one lying wholly outside the image,
			// returns false. Example: se = {(0,0),(1,0)} at x = width - 1 tests only the centre.
			int i, j;
			bool bOn = false;

			foreach (Point pt in se)
			{
				i = x + pt.X;
				if (i >= 0 && i < width)
				{
					j = y + pt.Y;
					if (j >=0 && j < height && GetPixel(pixel0, stride, i, j))
					{
						bOn = true;
						break;
					}
				}
			}
			return bOn;
		}

		public static unsafe bool NeighbourhoodMinimum( 
			byte *pixel0, int stride, int x, int y, Point[] se, int width, int height)
		{
			// Mirrors NeighbourhoodMaximum, but returns true as soon as an in-range offset pixel
			// is OFF. It returns false only when every in-range pixel is ON or no offset is in
			// range.
			int i, j;
			bool bOn = false;

			foreach (Point pt in se)
			{
				i = x + pt.X;
				if (i >= 0 && i < width)
				{
					j = y + pt.Y;
					if (j >=0 && j < height && !GetPixel(pixel0, stride, i, j))
					{
						bOn = true;
						break;
					}
				}
			}
			return bOn;
		}

		#endregion

		#region Tracking Bitmaps

		public static Point[] GetExteriorBorderPoints(Bitmap mask)
		{
			Point[] ptBs;
			// Locks the whole mask read-only as 1-bit. The lock is released once the worker
			// returns, so the worker must not keep pointers into the buffer.
			Rectangle oRect = new Rectangle(0, 0, mask.Width, mask.Height);
			BitmapData maskData = mask.LockBits(oRect, ImageLockMode.ReadOnly, 
				PixelFormat.Format1bppIndexed);

			ptBs = GetExteriorBorderPoints(maskData, oRect);
			mask.UnlockBits(maskData);
			return ptBs;
		}

		public static unsafe Point[] GetExteriorBorderPoints(BitmapData maskData, 
			Rectangle oRect)
		{

			// Collects the background pixels that touch the foreground: an OFF pixel joins the
			// list when at least one of its four edge neighbours is ON. Points come out row by row
			// for the interior, then for each image edge the rectangle reaches, so the list is not
			// a connected chain.
			byte* pMask = (byte *)maskData.Scan0.ToPointer();
			byte* pRow;
			int i, x, remainder;
			// The main scan leaves out the outermost row and column on every side so that pRow -
			// stride, pRow + stride, x - 1 and x + 1 stay inside the buffer; the image edges are
			// handled separately below.
			int yMin = Math.Max(1, oRect.Top);
			int yMax = Math.Min(oRect.Bottom ,maskData.Height - 1);
			int xMin = Math.Max(oRect.Left, 1);
			int xMax = Math.Min(oRect.Right, maskData.Width - 1);

			int stride = maskData.Stride;

			int rowOffset;
			Point oPt;

			ArrayList borderPts = new ArrayList(512);

			for (i = yMin; i < yMax; i++)
			{
				rowOffset = i * stride + xMin / 8;
				pRow = pMask + rowOffset;
				remainder = xMin % 8;
				// Vertical neighbours are read with the same bit index one stride up and down.
				// Horizontal ones use full addressing, because x + 1 or x - 1 may lie in the
				// neighbouring byte.
				for (x = xMin; x < xMax; x++)
				{
					if (!GetPixel(pRow, remainder))
					{
						if (GetPixel(pRow - stride, remainder)
							|| GetPixel(pRow + stride, remainder)
							|| GetPixel(pMask, stride, x + 1, i)
							|| GetPixel(pMask, stride, x - 1, i))
						{
							oPt = new Point(x, i);
							borderPts.Add(oPt);
						}
					}

					if (remainder == 7)
					{
						remainder = 0;
						pRow++;
					}
					else
						remainder++;
				}
			}

			// Each image edge that oRect reaches is scanned: the top row here, then the bottom row
			// and the left and right columns.
			if (oRect.Top == 0)
			{
				// The top row has no row above, so only the row below and the left and right
				// neighbours count. The corners are checked separately, because there x - 1 or x +
				// 1 would leave the row.
				for (x = xMin; x < xMax; x++)
				{
					if (!GetPixel(pMask, stride, x, 0)) 
					{
						if (GetPixel(pMask, stride, x, 1) ||
							GetPixel(pMask, stride, x + 1, 0) ||
							GetPixel(pMask, stride, x - 1, 0))
						{
							oPt = new Point(x, 0);
							borderPts.Add(oPt);
						}
					}
				}

				if (oRect.Left == 0)
				{
					// A corner pixel has only two neighbours inside the image.
					if (!GetPixel(pMask, stride, 0, 0))
					{
						if (GetPixel(pMask, stride, 0, 1) ||
							GetPixel(pMask, stride, 1, 0))
						{
							oPt = new Point(0, 0);
							borderPts.Add(oPt);
						}
					}
				}

				if (oRect.Right == maskData.Width)
				{
					if (!GetPixel(pMask, stride, maskData.Width - 1, 0))
					{
						if (GetPixel(pMask, stride, maskData.Width - 2, 0) ||
							GetPixel(pMask, stride, maskData.Width - 1, 1))
						{
							oPt = new Point(maskData.Width - 1, 0);
							borderPts.Add(oPt);
						}
					}
				}

			}

				if (oRect.Bottom == maskData.Height)
				{
					// The bottom-row checks mirror the top-row ones, looking at the row above
					// instead of the row below.
					for (x = xMin; x < xMax; x++)
					{
						if (!GetPixel(pMask, stride, x, maskData.Height - 1))
						{
							if (GetPixel(pMask, stride, x, maskData.Height - 2) ||
								GetPixel(pMask, stride, x + 1, maskData.Height - 1) ||
								GetPixel(pMask, stride, x - 1, maskData.Height - 1))
							{
								oPt = new Point(x, maskData.Height - 1);
								borderPts.Add(oPt);
							}
						}
					}

					if (oRect.Left == 0)
					{
						if (!GetPixel(pMask, stride, 0, maskData.Height - 1))
						{
							if (GetPixel(pMask, stride, 0, maskData.Height - 2) ||
								GetPixel(pMask, stride, 1, maskData.Height - 1))
							{
								oPt = new Point(0, maskData.Height - 1);
								borderPts.Add(oPt);
							}
						}
					}

					if (oRect.Right == maskData.Width)
					{
						if (!GetPixel(pMask, stride, maskData.Width - 1, maskData.Height - 1))
						{
							if (GetPixel(pMask, stride, maskData.Width - 2, maskData.Height - 1) ||
								GetPixel(pMask, stride, maskData.Width - 1, maskData.Height - 2))
							{
								oPt = new Point(maskData.Width - 1, maskData.Height - 1);
								borderPts.Add(oPt);
							}
						}
					}
				}

				if (oRect.Left == 0)
				{
					// The left and right columns cover only rows yMin to yMax - 1, since the
					// corners were handled with the top and bottom rows.
					for (i = yMin; i < yMax; i++)
					{
						if (!GetPixel(pMask, stride, 0, i))
						{
							if (GetPixel(pMask, stride, 1, i) ||
								GetPixel(pMask, stride, 0, i + 1) ||
								GetPixel(pMask, stride, 0, i - 1))
							{
								oPt = new Point(0, i); 
								borderPts.Add(oPt);
							}
						}
					}
				}

				if (oRect.Right == maskData.Width)
				{
					for (i = yMin; i < yMax; i++)
					{
						if (!GetPixel(pMask, stride, maskData.Width - 1, i))
						{
							if (GetPixel(pMask, stride, maskData.Width - 2, i) ||
								GetPixel(pMask, stride, maskData.Width - 1, i + 1) ||
								GetPixel(pMask, stride, maskData.Width - 1, i - 1))
							{
								oPt = new Point(maskData.Width - 1, i); 
								borderPts.Add(oPt);
							}
						}
					}
				}

			// ArrayList boxes each Point, and ToArray with the element type unboxes them into a
			// typed array.
			return (Point[])borderPts.ToArray(typeof(Point));
		}

		public static Point[] GetBorderPoints(Bitmap mask)
		{
			Point[] ptBs;
			Rectangle oRect = new Rectangle(0, 0, mask.Width, mask.Height);
			BitmapData maskData = mask.LockBits(oRect, ImageLockMode.ReadOnly, 
				PixelFormat.Format1bppIndexed);

			ptBs = GetBorderPoints(maskData, oRect);
			mask.UnlockBits(maskData);
			return ptBs;
		}

		public static unsafe Point[] GetBorderPoints(BitmapData maskData, Rectangle oRect)
		{

			// Counterpart of GetExteriorBorderPoints for the foreground: an interior ON pixel is
			// listed when any of its four edge neighbours is OFF, so the points lie just inside
			// the objects rather than just outside them.
			byte* pMask = (byte *)maskData.Scan0.ToPointer();
			byte* pRow;
			int i, x, remainder;
			int yMin = Math.Max(1, oRect.Top);
			int yMax = Math.Min(oRect.Bottom ,maskData.Height - 1);
			int xMin = Math.Max(oRect.Left, 1);
			int xMax = Math.Min(oRect.Right, maskData.Width - 1);

			int stride = maskData.Stride;

			int rowOffset;
			Point oPt;

			ArrayList borderPts = new ArrayList(512);

			for (i = yMin; i < yMax; i++)
			{
				rowOffset = i * stride + xMin / 8;
				pRow = pMask + rowOffset;
				remainder = xMin % 8;
				for (x = xMin; x < xMax; x++)
				{
					if (GetPixel(pRow, remainder))
					{
						if (!GetPixel(pRow - stride, remainder)
							|| !GetPixel(pRow + stride, remainder)
							|| !GetPixel(pMask, stride, x + 1, i)
							|| !GetPixel(pMask, stride, x - 1, i))
						{
							oPt = new Point(x, i);
							borderPts.Add(oPt);
						}
					}

					if (remainder == 7)
					{
						remainder = 0;
						pRow++;
					}
					else
						remainder++;
				}
			}

			if (oRect.Top == 0)
			{
				// On the image edges every ON pixel is listed without a neighbour test, because
				// such a pixel touches the outside of the image.
				for (x = xMin; x < xMax; x++)
				{
					if (GetPixel(pMask, stride, x, 0)) 
					{
						oPt = new Point(x, 0);
						borderPts.Add(oPt);
					}
				}

				if (oRect.Left == 0 && GetPixel(pMask, stride, 0, 0))
				{
					oPt = new Point(0, 0);
					borderPts.Add(oPt);
				}

				if (oRect.Right == maskData.Width && GetPixel(pMask, 
					stride, maskData.Width - 1, 0))
				{
					oPt = new Point(maskData.Width - 1, 0);
					borderPts.Add(oPt);
				}

			}

				if (oRect.Bottom == maskData.Height)
				{
					for (x = xMin; x < xMax; x++)
					{
						if (GetPixel(pMask, stride, x, maskData.Height - 1))
						{
							oPt = new Point(x, maskData.Height - 1);
							borderPts.Add(oPt);
						}
					}

					if (oRect.Left == 0 && GetPixel(pMask, stride, 0, maskData.Height - 1))
					{
						oPt = new Point(0, maskData.Height - 1);
						borderPts.Add(oPt);
					}

					if (oRect.Right == maskData.Width && GetPixel(pMask, 
						stride, maskData.Width - 1, maskData.Height - 1))
					{
						oPt = new Point(maskData.Width - 1, maskData.Height - 1);
						borderPts.Add(oPt);
					}
				}

				if (oRect.Left == 0)
				{
					for (i = yMin; i < yMax; i++)
					{
						if (GetPixel(pMask, stride, 0, i))
						{
							oPt = new Point(0, i);
							borderPts.Add(oPt);
						}
					}
				}

				if (oRect.Right == maskData.Width)
				{
					for (i = yMin; i < yMax; i++)
					{
						if (GetPixel(pMask, stride, maskData.Width - 1, i))
						{
							oPt = new Point(maskData.Width - 1, i);
							borderPts.Add(oPt);
						}
					}
				}
			return (Point[])borderPts.ToArray(typeof(Point));
		}

		// Get the borderpoints of all objects in an image.
		public static Point[][] GetObjectBorderPoints(Bitmap oMask)
		{

			// Returns one point array per traced contour, outer and inner, in the order their
			// starting pixels are met when scanning row by row.
			Point[][] objectBorderPts;
			Rectangle oRect = new Rectangle(0, 0, oMask.Width, oMask.Height);
			BitmapData maskData = oMask.LockBits(oRect, ImageLockMode.ReadOnly, 
				PixelFormat.Format1bppIndexed);

			objectBorderPts = GetObjectBorderPoints(maskData, oRect);
			oMask.UnlockBits(maskData);
			return objectBorderPts;

		}

		private static unsafe Point[][] GetObjectBorderPoints(BitmapData maskData, 
			Rectangle oRect)
		{
			// Scans the mask row by row and starts a trace at each pixel that begins a contour not
			// yet followed. TrackBorder appends each finished chain to objectBorderPts.
			ArrayList objectBorderPts = new ArrayList();

			// maskNew records contour pixels already visited, so an outer border is traced once
			// rather than once from every pixel on it.
			Bitmap maskNew = new Bitmap(oRect.Width, oRect.Height, PixelFormat.Format1bppIndexed);

			// maskNG is one pixel larger on every side, so TrackBorder can mark neighbours just
			// outside the image, such as x = -1, without writing past its buffer.
			Bitmap maskNG = new Bitmap(oRect.Width + 2, oRect.Height + 2, 
				PixelFormat.Format1bppIndexed);

			// maskNew is locked over oRect and maskNG over its whole padded size, so the
			// coordinates in maskNG are offset by (1, 1) when it is read or written.
			BitmapData maskNewData = maskNew.LockBits(oRect, ImageLockMode.ReadOnly, 
				PixelFormat.Format1bppIndexed);

			BitmapData maskNGData = maskNG.LockBits(new Rectangle(0, 0, maskNG.Width, maskNG.Height), ImageLockMode.ReadOnly, 
				PixelFormat.Format1bppIndexed);

			byte *pMask, pMaskRow, pMaskNew, pMaskNewRow, pMaskNGData;

			int remainder;
			int x, y;

			IntPtr ptrFirstPixel = maskData.Scan0;
			pMask = (byte *)ptrFirstPixel.ToPointer();

			ptrFirstPixel = maskNewData.Scan0;
			pMaskNew = (byte *)ptrFirstPixel.ToPointer();

			ptrFirstPixel = maskNGData.Scan0;
			pMaskNGData = (byte *)ptrFirstPixel.ToPointer();

			for (y = 0; y < oRect.Height; y++)
			{
				pMaskRow = pMask + y * maskData.Stride;
				pMaskNewRow = pMaskNew + y * maskNewData.Stride;
				remainder = 0;
				for (x = 0; x < oRect.Width; x++)
				{
					// An outer contour starts at an unvisited ON pixel whose pixel above is OFF or
					// outside the image. An inner contour starts at an ON pixel whose pixel below
					// is OFF or outside the image and is not yet marked in maskNG, that is, next
					// to a hole that no trace has reached yet. Reading maskNG at (x + 1, y + 2)
					// gives the pixel below in padded coordinates.
					if (GetPixel(pMaskRow, remainder)) 
					{
						// Check if this pixel is an external contour point.
						// (Pixel is ON and the previous one is OFF)

						if (!GetPixel(pMaskNewRow, remainder))
						{
							// Check if there is really a contour for a new object

							if (y == 0 || !GetPixel(pMaskRow - maskData.Stride, remainder))
								TrackBorder(x, y, true, maskData, maskNewData, maskNGData, 
									objectBorderPts);
						}

						// Check if this pixel is an internal contour point.
						// (Pixel is ON and the next one is OFF)

						if (!GetPixel(pMaskNGData, maskNGData.Stride, x + 1, y + 2))
						{
							// Check if there is really a contour for a new object

							if (y == maskData.Height - 1 || !GetPixel(pMaskRow + 
								maskData.Stride, remainder))
								TrackBorder(x, y, false, maskData, maskNewData, 
									maskNGData, objectBorderPts);
						}
					}

					if (remainder == 7)
					{
						remainder = 0;
						pMaskRow++;
						pMaskNewRow++;
					}
					else
						remainder++;
				}
			}
			// The scratch masks are released here, and only the collected chains leave the method.
			maskNew.UnlockBits(maskNewData);
			maskNG.UnlockBits(maskNGData);
			maskNew.Dispose();
			maskNG.Dispose();

			// Each entry of objectBorderPts is a Point[] built by TrackBorder, copied into the
			// jagged result.
			Point[][] objPts = new Point[objectBorderPts.Count][];
			objectBorderPts.CopyTo(objPts);
			return objPts;
		}

		/// <summary>
		/// Finds the edge for an object
		/// </summary>
		/// <param name="x">x of first border</param>
		/// <param name="y">y of first border</param>
		/// <param name="bExternalContour">exterior(true) or interior (false) contour</param>
		/// <param name="oMaskData">The object where the border should be found</param>
		/// <param name="oLPData">A list(true) of visited border points</param>
		private static unsafe void TrackBorder(int x, int y, bool bExternalContour, 
			BitmapData oMaskData, BitmapData oLPData, 
			BitmapData oNGData, ArrayList oBorderPts)
		{
			// A chain code

			ArrayList borderChainCode = new ArrayList(512);
			// Follows one contour by eight-neighbour tracing from (x, y) until it returns to that
			// point, recording each step in borderChainCode. At each point the eight directions
			// are tried in order from startBranch. Every OFF or off-image neighbour passed over is
			// marked in oNGData, and the first ON neighbour becomes the next point and is marked
			// in oLPData. The chain of a closed contour begins and ends with the start point, and
			// it is appended to oBorderPts.
			Point startPt = new Point(x, y); //Set startpoint to the new found border
			Point pt0 = new Point(x, y);
			Point pt = new Point(x, y);

			// initialize chainCode array with startPoint
			borderChainCode.Add(new Point(x, y));
			
			// The branch ptA is the one clockwise 
            // or counterclockwise of the branch where the border came from.

            Point[] se = new Point[8];
            // Directions are in image coordinates with y growing downward: index 0 is right, and
            // each next index turns a further 45 degrees clockwise, ending at 7, up-right.
            se[0] = new Point(1,0);       // branch < 1, 0 >
            se[1] = new Point(1 ,1);      // branch < 1, 1 >
            se[2] = new Point(0, 1);       // branch < 0, 1 >
            se[3] = new Point(-1, 1);      // branch < -1, 1 >
            se[4] = new Point(-1, 0);      // branch < -1, 0 >
            se[5] = new Point(-1, -1);     // branch < -1, -1 >
            se[6] = new Point(0, -1);      // branch < 0, -1 >
            se[7] = new Point(1, -1);      // branch < 1, -1 >
			
			unsafe
			{
				IntPtr maskDataPtr = oMaskData.Scan0;
				byte *pMaskData = (byte *)maskDataPtr.ToPointer();

				IntPtr oLPDataPtr = oLPData.Scan0;
				byte *pLPData = (byte *)oLPDataPtr.ToPointer();

				byte *pNGData = (byte *)oNGData.Scan0.ToPointer();

				int startBranch;
				// An outer trace starts its search at up-right (7), and an inner trace at
				// down-left (3).
				if (bExternalContour) 
				{
					startBranch = 7; 
				}
				else
				{
					startBranch = 3;
				}

				int branch;
				bool bElementFound;

				// The walk ends at its first return to the start point.
				do 
				{
					branch = startBranch;
					bElementFound = true;

					do 
					{
						pt0.X = pt.X + se[branch].X;
						pt0.Y = pt.Y + se[branch].Y;

						// Neighbours outside the image count as OFF and are marked too. maskNG's
						// one-pixel margin holds them, since pt0 is never more than one pixel
						// outside the image.
						if ((pt0.X >= 0) && (pt0.X < oMaskData.Width) && (pt0.Y >= 0) &&
							(pt0.Y < oMaskData.Height)) 
						{
							if (GetPixel(pMaskData, oMaskData.Stride, pt0.X, pt0.Y)) 
							{
								// found a ON point
								bElementFound = false;
								break;
							}
							else
							{
								SetPixel(pNGData, oNGData.Stride, pt0.X + 1, pt0.Y + 1, true);
							}
						}
						else
						{
							//Out of range, so not visible (ON point)
							SetPixel(pNGData, oNGData.Stride, pt0.X + 1, pt0.Y + 1, true);
						}

						// Turns clockwise to the next direction. The inner loop stops once all
						// eight directions have been tried.
						branch = (branch + 1) % 8;
					} while (branch != startBranch);

					// No ON neighbour among all eight means the pixel stands alone, so the chain
					// keeps only that point and tracing ends.
					if (bElementFound) 
					{
						if (borderChainCode.Count > 1) 
							System.Diagnostics.Debug.WriteLine(
								"Warning: border at (" + pt.ToString() + 
								") is one point extrusion or recession.");

						break;
					}
					else
					{
						SetPixel(pLPData, oLPData.Stride, pt0.X, pt0.Y, true);
						pt.X = pt0.X;
						pt.Y = pt0.Y;

						borderChainCode.Add(new Point(pt0.X, pt0.Y));
						// The next search begins two steps counterclockwise of the move just made.
						// After a step right (branch 0) it starts at 6, up; after a step down (2)
						// it starts at 0, right.
						startBranch = (branch + 6) % 8;
					}
				} while ((pt.X != startPt.X) || (pt.Y != startPt.Y));
			}

			// The chain is copied into a typed array before it is added.
			Point[] borderPts = new Point[borderChainCode.Count];
			borderChainCode.CopyTo(borderPts);
			oBorderPts.Add(borderPts);
		}

		#endregion

		#region Fill

		public static unsafe void Fill(Bitmap oBitmap, bool value)
		{
			if (oBitmap.PixelFormat != PixelFormat.Format1bppIndexed)
				throw new System.ArgumentException("This method only works for 1-bit masks");

			Rectangle oRect = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData maskData = oBitmap.LockBits(oRect, ImageLockMode.WriteOnly, 
				oBitmap.PixelFormat);

			// Writes whole bytes, so every pixel in a row, and the padding up to the stride, gets
			// the same value: 0xFF sets all pixels ON and 0 clears them.
			long	ptrFirstPixel = maskData.Scan0.ToInt64();
			byte *pRow;
			byte fill;

			if (value)
				fill = 0xFF;
			else
				fill = 0;

			int row, col;

			for (row = 0; row < maskData.Height; row++)
			{
				pRow = (byte *)ptrFirstPixel + row*maskData.Stride;
				for (col = 0; col < maskData.Stride; col++)
				{
					*pRow = fill;
					pRow++;
				}
			}
			oBitmap.UnlockBits(maskData);
		}

		#endregion

		#region Somma
		public static unsafe Rectangle GetBounds(Bitmap image)
		{
			if (image.PixelFormat != PixelFormat.Format1bppIndexed)
				throw new System.ArgumentException("This method only works for 1-bit masks");

			Rectangle oRect = new Rectangle(0, 0, image.Width, image.Height);
			BitmapData maskData = image.LockBits(oRect, ImageLockMode.ReadOnly, 
				image.PixelFormat);

			// Grows a rectangle to cover every ON pixel. The first one found sets a 1 by 1 box,
			// and each later pixel outside the box is merged with Rectangle.Union, which gives the
			// smallest rectangle holding both. With ON pixels at (3, 2) and (5, 4), the result is
			// X 3, Y 2, width 3, height 3. A mask with no ON pixel returns an empty rectangle at
			// (0, 0).
			byte *pMask = (byte *)maskData.Scan0.ToPointer();
			int col, row;

			// Initial bounding box at bottom left corner
			Rectangle boundRect = new Rectangle();
			Rectangle pixelRect = new Rectangle(0, 0, 1, 1);

			for (row = 0; row < maskData.Height; row++)
			{
				for (col = 0; col < maskData.Width; col++)
				{
					// Pixels already inside the box are skipped, so Union runs only when the box
					// has to grow.
					if (GetPixel(pMask, maskData.Stride, col, row)
						&& !boundRect.Contains(col, row))
					{
						pixelRect.X = col;
						pixelRect.Y = row;

						// Increase size of boundingBoxRelative by one stencil

						if (boundRect.IsEmpty)
						{
							// Initial bounding box at bottom left corner
							boundRect.X = col;
							boundRect.Y = row;
							boundRect.Width = 1;
							boundRect.Height = 1;
						}
						else
						{
							// Add next pixel to the bounding box.
							boundRect = Rectangle.Union(boundRect, pixelRect);
						}
					}
				}
			}

			image.UnlockBits(maskData);

			return boundRect;
		}

		#endregion


		/* 
		 Generate colormapping in a bitmap, using GDI+. The source image has to be
		 in some paletted format like 1- 4- or 8-bit.
		*/
		public static void SetColorMap(Bitmap oMask, Color backGroundColor, Color foregroundGroundColor)
		{
			// Bitmap.Palette returns a copy, so the edited entries take effect only when the
			// palette is assigned back. In a 1-bit image, index 0 is the colour of OFF pixels and
			// index 1 the colour of ON pixels.
			ColorPalette palette = oMask.Palette;
			palette.Entries[1] = foregroundGroundColor;
			palette.Entries[0] = backGroundColor;
			oMask.Palette = palette;
		}

		public static void SetColorMap(Bitmap oMask, Color foregroundColor)
		{
			// Uses a transparent background, so only ON pixels are drawn, in the foreground
			// colour.
			SetColorMap(oMask, Color.Transparent, foregroundColor);
		}

		#region Conversions between Bitmap and Region (a GDI structure)

		public static unsafe Region ToRegion(Bitmap objBitmap)
		{
			if (objBitmap.PixelFormat != PixelFormat.Format1bppIndexed)
				throw new System.ArgumentException("This method only works for 1-bit masks");

			// Builds the region from an empty start as a union of 1 by 1 rectangles, one Union
			// call per ON pixel. The caller owns the returned Region.
			Region rgn = new Region();
			rgn.MakeEmpty();

			long	ptrFirstPixel;
			byte *pRow;
			int x, y, remainder;
			Rectangle oRect = new Rectangle(0, 0, 1, 1);

			BitmapData objBitmapData = objBitmap.LockBits(
				new Rectangle(0, 0, objBitmap.Width, objBitmap.Height), 
				ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed);

			ptrFirstPixel = objBitmapData.Scan0.ToInt64();
			for (y = 0; y < objBitmapData.Height; y++)
			{
				pRow = (byte *)ptrFirstPixel + y * objBitmapData.Stride;
				remainder = 0;
				for (x = 0; x < objBitmapData.Width; x++)
				{
					if (GetPixel(pRow, remainder))
					{
						oRect.X = x;
						oRect.Y = y;
						rgn.Union(oRect);
					}
					
					if (remainder == 7)
					{
						remainder = 0;
						pRow++;
					}
					else
						remainder++;
				}
			}
			objBitmap.UnlockBits(objBitmapData);
			return rgn;
		}

		public static Bitmap FromRegion(Region oRgn, int iWidth, int iHeight, Color color)
		{
			// Pixels are set where the region contains their integer coordinates and cleared
			// elsewhere, then shown in the given colour over a transparent background.
			Bitmap oBitmap = new Bitmap(iWidth, iHeight, PixelFormat.Format1bppIndexed);
			Image1.SetColorMap(oBitmap, color);
			Image1.Fill(oBitmap, oRgn);

			return oBitmap;
		}

		public static void Fill(Bitmap image, Region rgn)
		{
			// Clears the pixels outside the region as well as setting those inside it.
			Fill(image, rgn, true);
		}

		public static unsafe void Fill(Bitmap image, Region rgn, bool clear)
		{
			// Tests each pixel with Region.IsVisible at its integer coordinate and sets the
			// matching bit. With clear set to false, pixels outside the region are not written.
			BitmapData bitmapData = image.LockBits(
				new Rectangle(0, 0, image.Width, image.Height), 
				ImageLockMode.WriteOnly, PixelFormat.Format1bppIndexed);

			long startAddress = bitmapData.Scan0.ToInt64();
			byte *pRow;
			int x, y, remainder;

			for (y = 0; y < bitmapData.Height; y++)
			{
				pRow = (byte *)startAddress + y * bitmapData.Stride;
				remainder = 0;
				for (x = 0; x < bitmapData.Width; x++)
				{
					if (rgn.IsVisible(x, y))
					{
						SetPixel(pRow, remainder, true);
					}
					else if (clear)
						SetPixel(pRow, remainder, false);
					
					if (remainder == 7)
					{
						remainder = 0;
						pRow++;
					}
					else
						remainder++;
				}
			}
			image.UnlockBits(bitmapData);
		}
		#endregion

		#region Stats
		public static unsafe int CountPixels(Bitmap oBitmap)
		{
			if (oBitmap.PixelFormat != PixelFormat.Format1bppIndexed)
				throw new System.ArgumentException("This method only works for 1-bit masks");

			Rectangle oRect = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
			BitmapData maskData = oBitmap.LockBits(oRect, ImageLockMode.ReadOnly, 
				oBitmap.PixelFormat);

			// Counts ON bits pixel by pixel up to Width, so the padding bits at the end of a row
			// are never counted.
			long	ptrFirstPixel = maskData.Scan0.ToInt64();
			byte *pRow;

			int x, y, remainder;
			int iCount = 0;

			for (y = 0; y < maskData.Height; y++)
			{
				remainder = 0;
				pRow = (byte *)ptrFirstPixel + y * maskData.Stride;
				for (x = 0; x < maskData.Width; x++)
				{
					if (GetPixel(pRow, remainder))
						iCount++;

					if (remainder == 7)
					{
						remainder = 0;
						pRow++;
					}
					else
						remainder++;
				}
			}
			oBitmap.UnlockBits(maskData);
			return iCount;
		}
		#endregion
	}
}
