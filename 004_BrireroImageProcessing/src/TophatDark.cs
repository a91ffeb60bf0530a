/*
 * Computes a dark top-hat. The original is copied into a scratch bitmap, sourceData itself is
 * closed in place, and Arithmetic.Subtract is then given the closed image as its first argument
 * and the saved original as its second. Only sourceData goes back to the caller, so whatever
 * Subtract writes into its first argument is the result. The Apply overloads run this on a copy of
 * the source.
 */
using System.Drawing;
using System.Drawing.Imaging;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public class TophatDark : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;

			int	repeats = 1;

			Point[] se = Morphology.CreateStructuringElement(3, Morphology.StructuringElementType.Ball);
		
			public TophatDark()
			{}
		
			public TophatDark(int size, StructuringElementType type, int repeats) : this(Morphology.CreateStructuringElement(size, type), repeats)
			{}

			public TophatDark(Point[] se, int repeats)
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
				// The original must be saved first, because cl.ApplyInPlace overwrites sourceData
				// with its closing.
				Image.CopyData(sourceData, tempData);

				Close cl = new Brirero.ImageProcessing.Morphology.Close(se, repeats);
				cl.Rectangle = rectangle;
				Arithmetic.Subtract ag = new Brirero.ImageProcessing.Arithmetic.Subtract();
				// Subtract gets the same rectangle as the closing, so both steps cover the same
				// area.
				ag.Rectangle = rectangle;
			
				cl.ApplyInPlace(sourceData);
				// The closed image comes first and the original second, the reverse of the roles
				// in TophatBright.
				ag.ApplyInPlace(sourceData, tempData);
			
				tempImg.UnlockBits(tempData);
				tempImg.Dispose();
			}
		}
	}
}
