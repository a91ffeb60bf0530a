/*
 * Performs a morphological opening. An Erode pass runs from the image into a scratch bitmap, then
 * a Dilate pass writes back into the image, and both passes share the structuring element, repeat
 * count and restriction rectangle. The Apply overloads open a copy, so the caller's source keeps
 * its pixels. ApplyInPlace(Bitmap) locks the whole image for the core routine, which disposes its
 * scratch bitmap before returning.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class Open : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;
		
			int	repeats = 1;

			Point[] se = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.Ball);
		
			public Open()
			{}
		
			public Open(int size, StructuringElementType type, int repeats) : this(Morphology.CreateStructuringElement(size, type), repeats)
			{}

			public Open(Point[] se, int repeats)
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
				get { return se; }
				set { se = value; }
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
				Erode er = new Erode(se, repeats);
				er.Rectangle = rectangle;
				Dilate di = new Dilate(se, repeats);
				di.Rectangle = rectangle;

				// Erode copies its source into its destination before its pass, so the blank
				// scratch needs no preparation.
				Bitmap tempImg = Image.BlankCopy(sourceData);
				BitmapData tempData = tempImg.LockBits(new Rectangle(0, 0, tempImg.Width, tempImg.Height), ImageLockMode.ReadWrite, tempImg.PixelFormat);
			
				// Eroding first and dilating second makes this an opening; Close uses the reverse
				// order.
				er.Apply(sourceData, tempData);
				di.Apply(tempData, sourceData);
				tempImg.UnlockBits(tempData);
				tempImg.Dispose();
			}
		}
	}
}
