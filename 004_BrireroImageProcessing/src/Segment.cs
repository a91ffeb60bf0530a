/*
 * Builds one-bit masks from colour images. GrowRegion compares each pixel's CIELab colour with
 * reference colours. It either grows outward from seed points in repeated passes over the mask's
 * exterior border, or it tests every pixel independently. Threshold marks the pixels whose channel
 * values lie inside inclusive per-channel bounds within a rectangle. GrowRegion keeps state across
 * calls: referenceLab is replaced when seed colours are sampled, and done changes how the next
 * Seeds-mode call starts.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
	/// <summary>
	/// Images are color segmented from an image / color.
	/// </summary>
	public class Segment
	{
		#region Region growing

		/// <summary>
		/// Apply(Bitmap) returns a new 1bpp mask. Apply(Bitmap, Bitmap) only adds set bits to an
		/// existing destination, which must be 1bpp and the same size as source.
		/// </summary>
		public class GrowRegion : IUnaryOperation 
		{
			public enum GrowModeType
			{
				None,
				Seeds,
				RegionAndSeeds,
				Image
			};

			#region fields

			private bool useSeedColors = true;
			private bool chromaticOnly = false;
			/// <summary>
			/// Any negative value means no limit, because the loop condition accepts
			/// maximumIterations &lt; 0.
			/// </summary>
			private int maximumIterations = -1;
			/// <summary>
			/// Set true when a call ended with no pending additions or ran in Image/None mode. Set
			/// false when the iteration limit stopped a growth that was still adding pixels.
			/// </summary>
			private bool done;
			/// <summary>
			/// A pixel matches only when its distance is strictly below this value. That distance
			/// is dC when chromaticOnly is set and dE otherwise.
			/// </summary>
			private double threshold;
			private GrowModeType growMode;
			private PointF[] seeds;
			/// <summary>
			/// Overwritten by Apply whenever useSeedColors is set and seeds is non-null. In every
			/// other case the caller must supply it before pixels are tested.
			/// </summary>
			private double[][] referenceLab;

			#endregion //fields

			#region properties

			public bool UseSeedColors
			{
				get { return useSeedColors; }
				set { useSeedColors = value; }
			}

			public bool ChromaticOnly
			{
				get { return chromaticOnly;	}
				set { chromaticOnly = value; }
			}

			public bool Done
			{
				get { return done; }
			}

			public double Threshold
			{
				get { return threshold; }
				set { threshold = value; }
			}

			public int MaximumIterations
			{
				get { return maximumIterations; }
				set { maximumIterations = value; }
			}

			public GrowModeType GrowMode
			{
				get { return growMode; }
				set { growMode = value; }
			}

			public PointF[] Seeds
			{
				get { return seeds; }
				set { seeds = value; }
			}

			public double[][] ReferenceLab
			{
				get { return referenceLab;	}
				set { referenceLab = value; }
			}

			#endregion //properties

			#region IUnaryOperation Members

			public Bitmap Apply(Bitmap source)
			{
				// Rejects seed-based growth only when there are neither seeds nor caller colours
				// to start from. Image and None modes pass this check.
				if (seeds == null && (!useSeedColors))
				{
					if (growMode == GrowModeType.Seeds || growMode == GrowModeType.RegionAndSeeds)
					{
						throw new ArgumentException("The combination of 'useSeedColors = false' with the "
							+ "current growMode and the lack of starting mask is useless!");
					}
				}

				// Create a destination bitmap.
				Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format1bppIndexed);

				// Call the second method.
				Apply(source, destination);

				return destination;
			}

			unsafe public void Apply(Bitmap source, Bitmap destination)
			{
				// If the filter must detect the seed colors itself, get the reference colors
				// from the average color around each seed.
				if (useSeedColors && seeds != null)
				{
					// Each seed gets its own reference colour: the mean of the 3x3 box around it.
					// For a seed at (10.4, 7.6) the box starts at (round(9.4), round(6.6)) = (9,
					// 7) and spans x 9..11, y 7..9.
					referenceLab = new double[seeds.Length][];
					Statistics st = new Statistics(source);
					for (int si = 0; si < seeds.Length; si += 1)
					{
						double[] sample = new double[3];
						Rectangle r = 
							new Rectangle(
								(int)Math.Round(seeds[si].X - 1),
								(int)Math.Round(seeds[si].Y - 1),
								3,
								3);
						st.Rectangle = r;
						ColorUtil.GammasRGBToCIELab(st.Mean(), sample);
						referenceLab[si] = sample;
					}
				}

				int x, y;
				int[] pixel = new int[3];
				double[] lab = new double[3];

				// Lock destination's bit
				Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
				// Source is always read as 24bppRgb, whatever its stored format, because
				// Image24.GetPixel walks three-byte pixels.
				BitmapData srcData = 
					source.LockBits(rect, 
						ImageLockMode.ReadOnly, 
						PixelFormat.Format24bppRgb);
				BitmapData destData = 
					destination.LockBits(rect, 
						ImageLockMode.ReadWrite, 
						PixelFormat.Format1bppIndexed);
				byte *destPtr = (byte *)destData.Scan0.ToPointer(); 
				// This stride is also used for temp and additions, which holds because both are
				// 1bpp bitmaps of destination's size.
				int destOffset = destData.Stride;

				// The lookup tables are fetched once so the per-pixel Lab conversion inside the
				// loops uses tables.
				double[] gammaLut = ColorUtil.GetInverseGammaLUT();
				double[] labLut = ColorUtil.GetCIEfLUT();

				if (growMode == GrowModeType.Seeds || growMode == GrowModeType.RegionAndSeeds)
				{
					int iterations = 0;
					int pixelCount = 0;
					int currentAdded;
					Rectangle innerSearchRect = new Rectangle(0, 0, rect.Width, rect.Height);

					Bitmap temp;
					BitmapData tempData;
					Bitmap additions; 
					BitmapData addData;
					byte *addPtr; 
					// temp holds the growing mask. After a completed Seeds run it restarts from
					// the seeds alone. Otherwise it continues from destination, so a run stopped
					// by MaximumIterations resumes when Apply is called again with the same
					// destination.
					if (growMode == GrowModeType.Seeds && done)
					{
						temp = new Bitmap(destination.Width, destination.Height, PixelFormat.Format1bppIndexed);
					}
					else
					{
						temp = (Bitmap) destination.Clone();
					}
					tempData = temp.LockBits(rect, 
						ImageLockMode.ReadWrite, 
						PixelFormat.Format1bppIndexed);
					byte *tempPtr = (byte *)tempData.Scan0.ToPointer();
					if (seeds != null)
					{
						// Seed pixels are set in the mask without any colour test.
						for (int i = 0; i < seeds.Length; i += 1)
						{
							Image1.SetPixel(tempPtr, destOffset, 
								(int)Math.Round(seeds[i].X), 
								(int)Math.Round(seeds[i].Y), true);
						}
					}

					// additions records pixels already tested. In Seeds mode it starts as a copy
					// of destination, so pixels already in destination are never retested. In
					// RegionAndSeeds mode it starts blank.
					if (growMode == GrowModeType.Seeds)
					{
						additions = (Bitmap) destination.Clone();
					}
					else
					{
						additions = new Bitmap(destination.Width, destination.Height, PixelFormat.Format1bppIndexed);
					}
					addData = additions.LockBits(rect, 
						ImageLockMode.ReadWrite, 
						PixelFormat.Format1bppIndexed);
					addPtr = (byte *)addData.Scan0.ToPointer();

					// Each pass tests the exterior border points of temp that lie inside
					// innerSearchRect. Growth stops after a pass that adds nothing, or once the
					// iteration limit is reached.
					do
					{
						int iterationsPixels = 0;
						int iterationsRun = 0;
						Rectangle iterationRect = new Rectangle();
						currentAdded = 0;
						Point[] points = 
							Image1.GetExteriorBorderPoints(tempData, innerSearchRect);
						
						// Draw all pixels in the array, if they meet the test. If so, keep
						// track of the smallest rectangle containing all matching colors.
						for (int pi = 0; pi < points.Length; pi += 1)
						{
							x = points[pi].X;
							y = points[pi].Y;
							// A tested pixel is skipped from then on, so a rejected pixel lying on
							// the border is not re-evaluated in every pass.
							if (!(Image1.GetPixel(addPtr, destOffset, x, y)))
							{
								// Get the Lab color, check if it meets the criteria, then add to
								// the region.
								Image24.GetPixel(srcData, x, y, pixel);
								ColorUtil.GammasRGBToCIELab(pixel, lab, gammaLut, labLut);
								// A pixel joins the region if it is close to any one reference
								// colour; the break stops at the first match.
								for (int si = 0; si < referenceLab.Length; si += 1)
								{
									double diff;
									if (this.chromaticOnly)
									{
										diff = ColorUtil.CIELabTodC(lab, referenceLab[si]);
									}
									else
									{
										diff = ColorUtil.CIELabTodE(lab, referenceLab[si]);
									}
									if (diff < threshold)
									{
										// iterationRect becomes the bounding box of this pass's
										// additions. For example, adding (5,5) gives (5,5,1,1),
										// and then adding (8,3) gives the union (5,3,4,3).
										if (!iterationRect.Contains(new 
											Point(x, y)))
										{
											if (iterationRect.IsEmpty)
											{
												iterationRect = new Rectangle(x, y, 1, 1);
											}
											else
											{
												iterationRect = Rectangle.Union(iterationRect, 
													new Rectangle(x, y, 1, 1));
											}
										}
										Image1.SetPixel(tempPtr, destOffset, x, y, true);
										currentAdded += 1;
										break;
									}
								}
								
								// Set the flag that the current point was processed.
								Image1.SetPixel(addPtr, destOffset, x, y, true);
								iterationsPixels += 1;
							}
							iterationsRun += 1;
						}

						// Make the new search rectangle: the old extended by 2 pixels (to
						// make sure the points found on the border are handled). But keep the
						// new rectangle within the old one, as points outside the old search
						// rect are already done, and do not have to be done again.
						iterationRect.Inflate(2, 2);
						iterationRect.Intersect(rect);
						innerSearchRect.Location = iterationRect.Location;
						innerSearchRect.Size = iterationRect.Size;
						
						pixelCount += currentAdded;
						iterations += 1;
					}
					while (currentAdded > 0 && (iterations < maximumIterations || maximumIterations < 0));

					// Copy the grown region into the destination bitmap
					Set.Union u = new Set.Union();
					u.Rectangle = rect;
					// The union reads both locked buffers, so all unlocking has to wait until
					// after it.
					u.ApplyInPlace(destData, tempData);
					temp.UnlockBits(tempData);
					destination.UnlockBits(destData);
					additions.UnlockBits(addData);
					source.UnlockBits(srcData);
					temp.Dispose();
					additions.Dispose();

					// done stays false when the loop ended on the iteration limit with pixels
					// still being added.
					if (currentAdded > 0)
					{
						done = false;
					}
					else
					{
						done = true;
					}
				}
				else
				{
					// growMode == Image or none: conventional thresholding
					byte *srcPtr = (byte *)srcData.Scan0.ToPointer();
					for (y = 0; y < rect.Height; y += 1)
					{
						// Each row start is computed from Stride, because rows may be padded
						// beyond width * 3 bytes.
						byte *rowPtr = srcPtr + y * srcData.Stride;
						for (x = 0; x < rect.Width; x += 1)
						{
							Image24.GetPixel(rowPtr, pixel);
							ColorUtil.GammasRGBToCIELab(pixel, lab, gammaLut, labLut);
							for (int si = 0; si < referenceLab.Length; si += 1)
							{
								double diff;

								if (this.chromaticOnly)
								{
									diff = ColorUtil.CIELabTodC(lab, referenceLab[si]);
								}
								else
								{
									diff = ColorUtil.CIELabTodE(lab, referenceLab[si]);
								}
								if (diff < threshold)
								{
									Image1.SetPixel(destPtr, destOffset, x, y, true);
									break;
								}
							}
							rowPtr += 3;
						} //for
					} //for
					destination.UnlockBits(destData);
					source.UnlockBits(srcData);
					done = true;
				}
			}

			#endregion //IUnaryOperation Members
		} //class GrowRegion

		#endregion //Region filling

		#region Thresholding

		/// <summary>
		/// Writes both true and false for every pixel inside the loop rectangle. Pixels outside
		/// that rectangle are left untouched in the destination.
		/// </summary>
		public class Threshold : IUnaryChainableOperation, IRectangleRestrictedOperation
		{
			#region fields

			/// <summary>
			/// The defaults, low {0} and high {255}, accept every 8-bit value.
			/// </summary>
			private int[] lowPixelValue = new int[1];
			private int[] highPixelValue = new int[] { 255} ;
			private Rectangle rectangle = new Rectangle();

			#endregion //fields

			#region properties

			public int[] LowPixelValue
			{
				get { return lowPixelValue; }
				set { lowPixelValue = value; }
			}

			public int[] HighPixelValue
			{
				get { return highPixelValue; }
				set { highPixelValue = value; }
			}

			public Rectangle Rectangle
			{
				get { return rectangle; }
				set { rectangle = value; }
			}

			#endregion //properties

			#region IUnaryChainableOperation Members

			/// <summary>
			/// Apply thresholding. Does not modify the source image; returns black/white mask
			/// </summary>
			/// <param name="source"></param>
			/// <returns></returns>
			public Bitmap Apply(Bitmap source)
			{
				Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format1bppIndexed);

				Apply(source, destination);

				return destination;
			}

			public void Apply(Bitmap source, Bitmap destination)
			{
				Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
				// Each bitmap is locked in its own format. A source that is neither 24bppRgb nor
				// 8bppIndexed matches no case, and nothing is written.
				BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
				BitmapData destinationData = destination.LockBits(rect, ImageLockMode.WriteOnly, destination.PixelFormat);

				this.Apply(sourceData, destinationData);

				source.UnlockBits(sourceData);
				destination.UnlockBits(destinationData);
			}

			unsafe public void Apply(BitmapData sourceData, BitmapData destinationData)
			{
				// Currently only implemented for 24bppRgb input (per channel) and
				// 8bppIndexed input (grayscale).
				byte *srcPixels = (byte *)sourceData.Scan0.ToPointer();
				byte *dstPixels = (byte *)destinationData.Scan0.ToPointer();

				Rectangle r = Util.LoopRectangle(rectangle, sourceData);
				switch (sourceData.PixelFormat)
				{
					case PixelFormat.Format24bppRgb:
					{
						// Convert int LUT's to rgb byte triplets
						int[] low = Util.ToTriplet(lowPixelValue);
						int[] high = Util.ToTriplet(highPixelValue);
						for (int y = r.Top; y < r.Bottom; y += 1)
						{
							byte *srcRow = srcPixels + y * sourceData.Stride + r.Left * 3;
							for (int x = r.Left; x < r.Right; x += 1)
							{
								// GDI+ stores 24bppRgb pixels as B, G, R. So byte 2, the red
								// channel, is checked against entry 0 of the triplets, and byte 0,
								// blue, against entry 2.
								if (srcRow[2] >= low[0] && 
									srcRow[1] >= low[1] &&
									srcRow[0] >= low[2] &&
									srcRow[2] <= high[0] &&
									srcRow[1] <= high[1] &&
									srcRow[0] <= high[2])
								{
									Image1.SetPixel(dstPixels, destinationData.Stride, x, y, true);
								}
								else
								{
									Image1.SetPixel(dstPixels, destinationData.Stride, x, y, false);
								}
								srcRow += 3;
							}
						}
						break;
					}
					case PixelFormat.Format8bppIndexed:
					{
						for (int y = r.Top; y < r.Bottom; y += 1)
						{
							byte *srcRow = srcPixels + y * sourceData.Stride + r.Left;
							for (int x = r.Left; x < r.Right; x += 1)
							{
								// The raw palette index is compared with the first bound entries;
								// the palette itself is not consulted.
								if (*srcRow >= lowPixelValue[0] && 
									*srcRow <= highPixelValue[0])
								{
									Image1.SetPixel(dstPixels, destinationData.Stride, x, y, true);
								}
								else
								{
									Image1.SetPixel(dstPixels, destinationData.Stride, x, y, false);
								}
								srcRow += 1;
							}
						}
						break;
					}
				}
			}

			#endregion //IUnaryChainableOperation Members
		} //Threshold

		#endregion //Thresholding

		#region Constructor

		public Segment()
		{}

		#endregion //Constructor
	} //class Segment
}
