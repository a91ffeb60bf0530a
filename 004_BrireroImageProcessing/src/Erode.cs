/*
 * Shrinks bright or set regions. Each pixel inside the restriction rectangle takes the minimum of
 * itself and the pixels at the structuring element's offsets, for 1-bit, 8-bit and 24-bit RGB
 * data. The Bitmap overloads lock whole images and pass their BitmapData to the core routine. The
 * core routine runs Repeats passes, each reading the previous pass's output from a scratch copy.
 * Source and destination must be separate buffers of the same size and format.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class Erode : IUnaryOperation, IUnaryChainableOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;
		
			public Erode(int size, StructuringElementType type, int repeats) : this(Morphology.CreateStructuringElement(size, type), repeats)
			{}
		
			int	repeats = 1;

			/// <summary>
			/// The default is the 3-wide Ball: the four direct neighbours, without the centre.
			/// </summary>
			Point[] se = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.Ball);
		
			public Erode(Point[] se, int repeats)
			{
				this.se = se;
				this.repeats = repeats;
			}

			public Erode()
			{
			}

			public Rectangle Rectangle
			{
				set { rectangle = value; }
				get { return rectangle; }
			}
			public int Repeats
			{
				set { repeats = value; }
				get { return repeats; }
			}
			public Point[] StructuringElement
			{
				get { return se; }
				set { se = value; }
			}
		
		
			public Bitmap Apply(Bitmap source)
			{
				Bitmap destination = Image.BlankCopy(source);
				Apply(source, destination);
				return destination;
			}
		
			public void Apply(Bitmap source, Bitmap destination)
			{
				Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
				BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
				BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);
				Apply(sourceData, destinationData);
				source.UnlockBits(sourceData);
				destination.UnlockBits(destinationData);
			}

            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
			{
				byte*	sourceBase, destinationBase;
				int	x, y, i, stride, n, con;

				destinationBase = (byte*)destinationData.Scan0.ToPointer();
				// Only the source stride is used, for both buffers, so the destination must have
				// the same layout.
				stride = sourceData.Stride;
				n = se.GetLength(0);
				con = n/2;
			
				Rectangle rect = Util.LoopRectangle(rectangle, sourceData);

				Bitmap tempImg = null;
				BitmapData tempData = null;

				// One pass reads the source directly. With more passes, a scratch copy carries the
				// previous pass's output, so the source itself is never written.
				if (repeats > 1)
				{
					tempImg = Image.BlankCopy(sourceData);
					tempData = tempImg.LockBits(new Rectangle(0, 0, sourceData.Width, sourceData.Height), ImageLockMode.ReadWrite, sourceData.PixelFormat);
					Image.CopyData(sourceData, tempData);
					sourceBase = (byte*)tempData.Scan0.ToPointer();
				}
				else
					sourceBase = (byte*)sourceData.Scan0.ToPointer();

				// This copy comes first, so pixels outside the rectangle and 1-bit pixels the pass
				// never clears keep their source values.
				Image.CopyData(sourceData, destinationData);
				
				for (i=0; i<repeats; i++)
				{
					switch (sourceData.PixelFormat)
					{
                        case PixelFormat.Format1bppIndexed:
                            for (y = rect.Top; y < rect.Bottom; y++)
                                for (x = rect.Left; x < rect.Right; x++)
                                    if (Image1.GetPixel(sourceBase, stride, x, y) && Image1.NeighbourhoodMinimum(sourceBase, stride, x, y, se, sourceData.Width, sourceData.Height))
                                        Image1.SetPixel(destinationBase, stride, x, y, false);
						break;
                        case PixelFormat.Format8bppIndexed:
							for (y=rect.Top; y<rect.Bottom; y++)
								for (x=rect.Left; x<rect.Right; x++)
									Image8.SetPixel(destinationBase, stride, x, y, System.Math.Min(Image8.GetPixel(sourceBase, stride, x, y), Image8.NeighbourhoodMinimum(sourceBase, stride, x, y, se, sourceData.Width, sourceData.Height)));
						break;
                        case PixelFormat.Format24bppRgb:
							int[] p = new int[3];
							int[] centre = new int[3];
							for (y=rect.Top; y<rect.Bottom; y++)
								for (x=rect.Left; x<rect.Right; x++)
								{
									Image24.NeighbourhoodMinimum(sourceBase, stride, x, y, se, sourceData.Width, sourceData.Height, p);
									// The structuring element leaves out the centre, which belongs to the neighbourhood.
									Image24.GetPixel(sourceBase, stride, x, y, centre);
									for (int k = 0; k < 3; k++)
										p[k] = System.Math.Min(p[k], centre[k]);
									Image24.SetPixel(destinationBase, stride, x, y, p);
								}
						break;
					}
				
					// For Repeats 2, pass one reads the source copy and its output is copied to
					// the scratch. Pass two reads that and writes the final result into the
					// destination, with no copy after it.
					if (i < repeats-1)
						Image.CopyData(destinationData, tempData);
				}
				if (repeats > 1)
				{
					tempImg.UnlockBits(tempData);
					tempImg.Dispose();
				}
			}
		}
	}
}
