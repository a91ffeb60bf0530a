/*
 * Builds structuring elements as arrays of pixel offsets and provides Filter, which picks one of
 * the morphology operations by enum value. The offsets are relative to the pixel being processed,
 * and none of the generated shapes contains (0,0), so the operations add the centre pixel
 * themselves. Filter only stores its settings. It builds a fresh operation on every Apply call, so
 * property changes take effect on the next call.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Collections;


namespace Brirero.ImageProcessing
{
	public partial class Morphology
	{
		public enum StructuringElementType
		{
			Flat = 0,
			Ball = 1,
			FlatForwards = 32,
			FlatBackwards = 33
		}
		public enum ElementaryType
		{
			Erode,
			Dilate,
			Open,
			Close,
			ProperOpen,
			ProperClose,
			Smooth,
			TophatBright,
			TophatDark
		}
	
		static public Point[] CreateStructuringElement(int size, StructuringElementType type)
		{
			ArrayList se = new ArrayList();
			int i, j;
			// k is the centre index. Size 3 gives k = 1, so i and j run over 0..2 and the offsets
			// over -1..1.
			int k = size/2;
			double r;
            StructuringElementType t = type;
            switch (t)
			{
				case StructuringElementType.Flat :
					// Flat fills the whole size-by-size square except the centre; size 3 yields 8
					// offsets.
					for (i=0; i<size; i++)
						for (j=0; j<size; j++)
							if (i!=k || j!=k)
								se.Add(new Point(i-k, j-k));
					break;
				case StructuringElementType.Ball :
					// The integer division happens before the conversion to double. Size 5 gives
					// radius 2: (1,1) at about 1.41 is kept, (2,1) at about 2.24 is dropped, and
					// 12 offsets remain. Size 3 gives the 4 direct neighbours.
					r = size / 2;
					for (i=0; i<size; i++)
						for (j=0; j<size; j++)
							if (i!=k || j!=k)
								if (Math.Sqrt(Math.Pow(i-k,2)+Math.Pow(j-k,2)) <= r)
									se.Add(new Point(i-k, j-k));
					break;
				// The two directional masks ignore size. Backwards is the left neighbour plus the
				// three pixels at y - 1; Forwards is the right neighbour plus the three at y + 1.
				case StructuringElementType.FlatBackwards :
					se.Add(new Point(-1, 0));
					se.Add(new Point(-1, -1));
					se.Add(new Point(0, -1));
					se.Add(new Point(1, -1));
					break;
				case StructuringElementType.FlatForwards :
					se.Add(new Point(-1, 1));
					se.Add(new Point(0, 1));
					se.Add(new Point(1, 1));
					se.Add(new Point(1, 0));
					break;
			}
			// A type matched by no case yields an empty array.
			return (Point[])se.ToArray(typeof(Point));
		}

		public class Filter : IUnaryOperation, IRectangleRestrictedOperation
		{
			Rectangle	rectangle;
			ElementaryType type;
			int size;
			StructuringElementType structuringElementType;
			int repeats = 1;
		
			public Filter(ElementaryType type, int size, StructuringElementType structuringElementType, int repeats)
			{
				this.type = type;
				this.size = size;
				this.structuringElementType = structuringElementType;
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
			public ElementaryType Type
			{
				set { type = value; }
				get { return type; }
			}
			public int Size
			{
				set { size = value; }
				get { return size; }
			}
			public StructuringElementType StructuringElementType
			{
				set { structuringElementType = value; }
				get { return structuringElementType; }
			}
		
			/// <summary>
			/// Every class built in the cases implements IRectangleRestrictedOperation, so the cast
			/// hands the restriction rectangle to the chosen operation.
			/// </summary>
			private IUnaryOperation CreateFilter()
			{
				IUnaryOperation filter = null;
				switch (type)
				{
					case ElementaryType.Close :
						filter = new Close(size, structuringElementType, repeats);
						break;
					case ElementaryType.Open :
						filter = new Open(size, structuringElementType, repeats);
						break;
					case ElementaryType.Dilate :
						filter = new Dilate(size, structuringElementType, repeats);
						break;
					case ElementaryType.Erode :
						filter = new Erode(size, structuringElementType, repeats);
						break;
					case ElementaryType.ProperOpen :
						filter = new ProperOpen(size, structuringElementType, repeats);
						break;
					case ElementaryType.ProperClose :
						filter = new ProperClose(size, structuringElementType, repeats);
						break;
					case ElementaryType.Smooth :
						filter = new Smooth(size, structuringElementType, repeats);
						break;
					case ElementaryType.TophatBright :
						filter = new TophatBright(size, structuringElementType, repeats);
						break;
					case ElementaryType.TophatDark :
						filter = new TophatDark(size, structuringElementType, repeats);
						break;
				}
				((IRectangleRestrictedOperation)filter).Rectangle = rectangle;
				return filter;
			}
		
			public Bitmap Apply(Bitmap source)
			{
				IUnaryOperation filter = CreateFilter();
				return filter.Apply(source);
			}
		
			public void Apply(Bitmap source, Bitmap destination)
			{
				IUnaryOperation filter = CreateFilter();
				filter.Apply(source, destination);
			}
		}
		
	}
}
