/*
 * Closes an image and then pulls the result back towards the original with Deconstruct. A copy of
 * the original is saved in a scratch bitmap, the data is closed in place, and Deconstruct compares
 * the closed data with the saved copy, writing into the closed data. The Apply overloads do this
 * on a copy of the source. ApplyInPlace(Bitmap) locks the whole image for the core routine.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class ProperClose : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;
		
			int	repeats = 1;

			Point[] se = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.Ball);
		
			public ProperClose()
			{}
		
			public ProperClose(int size, StructuringElementType type, int repeats) : this(Morphology.CreateStructuringElement(size, type), repeats)
			{}

			public ProperClose(Point[] se, int repeats)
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
				Bitmap tempImg = Image.BlankCopy(sourceData);
				BitmapData tempData = tempImg.LockBits(new Rectangle(0, 0, tempImg.Width, tempImg.Height), ImageLockMode.ReadWrite, tempImg.PixelFormat);
				// The original must be saved before closing, because close.ApplyInPlace overwrites
				// sourceData and Deconstruct needs the unclosed image as its mask.
				Image.CopyData(sourceData, tempData);
			
				Close close = new Close(se, repeats);
				close.Rectangle = rectangle;
				Deconstruct dc = new Deconstruct();
				dc.Rectangle = rectangle;

				close.ApplyInPlace(sourceData);
				// Deconstruct only acts on 1-bit data, so for other formats the result is the
				// plain closing.
				dc.ApplyInPlace(sourceData, tempData);
			
				tempImg.UnlockBits(tempData);
				tempImg.Dispose();
			}
		}
	}
}
