/*
 * Smooths an image by closing it and then opening it. Both steps run in place on the same data
 * with the shared structuring element, repeat count and rectangle. Close and Open each allocate
 * and dispose their own scratch bitmap, so this class needs none. The Apply overloads smooth a
 * copy, leaving the source unchanged.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class Smooth : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;
		
			int	repeats = 1;

			Point[] se = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.Ball);
		
			public Smooth()
			{}
		
			public Smooth(int size, StructuringElementType type, int repeats) : this(Morphology.CreateStructuringElement(size, type), repeats)
			{}

			public Smooth(Point[] se, int repeats)
			{
				this.se = se;
				this.repeats = repeats;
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
				set { se = value; }
				get { return se; }
			}
		
		
			public Bitmap Apply(Bitmap source)
			{
				Bitmap destination = Image.Copy(source);
				ApplyInPlace(destination);
				return destination;
			}
		
			public void Apply(Bitmap source, Bitmap destination)
			{
				Image.CopyData(source, destination);
				ApplyInPlace(destination);
			}
		
			public void ApplyInPlace(Bitmap source)
			{
				Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
				BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadWrite, source.PixelFormat);
				ApplyInPlace(sourceData);
				source.UnlockBits(sourceData);
			}

			public void ApplyInPlace(BitmapData sourceData)
			{
				Close close = new Close(se, repeats);
				close.Rectangle = rectangle;
				Open open = new Open(se, repeats);
				open.Rectangle = rectangle;

				// The order matters: the opening works on the closed image, so swapping these
				// calls generally gives a different result.
				close.ApplyInPlace(sourceData);
				open.ApplyInPlace(sourceData);
			}
		}
	}
}
