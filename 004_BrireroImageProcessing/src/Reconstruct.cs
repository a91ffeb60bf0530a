/*
 * Grows the set pixels of a 1-bit image within a mask. A pixel is set if it is clear in the first
 * image, set in the second, and NeighbourhoodMaximum over a half-neighbourhood mask reports true
 * for it. Sweeps repeat until nothing changes. The Bitmap overload locks both images over the
 * first image's bounds, so the second must be at least as large, and it unlocks both after the
 * core routine. ProperOpen calls this with an opened image first and the original second.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class Reconstruct
		{
			Rectangle	rectangle;
		
			public Reconstruct()
			{}

			public Rectangle Rectangle
			{
				set { rectangle = value; }
				get { return rectangle; }
			}
						
			// source1Data will get the result.
			public void ApplyInPlace(Bitmap source1, Bitmap source2)
			{
				Rectangle bounds = new Rectangle(0, 0, source1.Width, source1.Height);
				BitmapData source1Data = source1.LockBits(bounds, ImageLockMode.ReadWrite, source1.PixelFormat);
				BitmapData source2Data = source2.LockBits(bounds, ImageLockMode.ReadOnly, source2.PixelFormat);
				ApplyInPlace(source1Data, source2Data);
				source1.UnlockBits(source1Data);
				source2.UnlockBits(source2Data);
			}

            public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data)
			{
				byte *source1Base = (byte*)source1Data.Scan0.ToPointer();
				byte *source2Base = (byte*)source2Data.Scan0.ToPointer();
				// The first image's stride addresses both buffers, so the two images must share
				// width and pixel format.
				int x, y, changed, stride = source1Data.Stride;
				Rectangle rect = Util.LoopRectangle(rectangle, source1Data);
				// Forward sweeps test the right neighbour and the three pixels at y + 1; backward
				// sweeps test the left neighbour and the three at y - 1.
				Point[] forwardMask = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.FlatForwards);
				Point[] backwardMask = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.FlatBackwards);

				// Pixels only go from clear to set, and only where the second image is set, so
				// each pixel changes at most once and the loop must end. The result never leaves
				// the union of the two inputs.
				do
				{
					changed = 0;
					// Only 1-bit data is handled; for any other format changed stays 0 and the
					// data is left as it was.
					switch (source1Data.PixelFormat)
					{
                        case PixelFormat.Format1bppIndexed:
                            for (y = rect.Top; y < rect.Bottom; y++)
                                for (x = rect.Left; x < rect.Right; x++)
                                    if (Image1.GetPixel(source2Base, stride, x, y) && !Image1.GetPixel(source1Base, stride, x, y) && Image1.NeighbourhoodMaximum(source1Base, stride, x, y, forwardMask, source1Data.Width, source1Data.Height))
                                    {
                                        Image1.SetPixel(source1Base, stride, x, y, true);
                                        changed++;
                                    }

                            // The reverse sweep lets growth travel right-to-left and upwards
                            // within the same round, so fewer rounds are needed.
                            for (y = rect.Bottom - 1; y >= rect.Top; y--)
                                for (x = rect.Right - 1; x >= rect.Left; x--)
                                    if (Image1.GetPixel(source2Base, stride, x, y) && !Image1.GetPixel(source1Base, stride, x, y) && Image1.NeighbourhoodMaximum(source1Base, stride, x, y, backwardMask, source1Data.Width, source1Data.Height))
                                    {
                                        Image1.SetPixel(source1Base, stride, x, y, true);
                                        changed++;
                                    }
                            break;
					}
				} while (changed > 0);
			}
		}
	}
}
