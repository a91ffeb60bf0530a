using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;


namespace Brirero.ImageProcessing
{
	using Region = System.Drawing.Region;

	public class Regions
	{
		static public Rectangle GetBounds(Bitmap image, Region region)
		{
			if (region == null)
			{
				return new Rectangle(0, 0, image.Width, image.Height);
			}
			else
			{
				// Region bounds are measured only for 24bppRgb images; Graphics.FromImage throws
				// for indexed formats, so those get the full image rectangle.
				if (image.PixelFormat == PixelFormat.Format24bppRgb)
				{
					Graphics g = Graphics.FromImage(image);
					Rectangle rect = Rectangle.Ceiling(region.GetBounds(g));
					g.Dispose();
					return rect;
				}
				else
				{
					return new Rectangle(0, 0, image.Width, image.Height);
				}
			}
		}

		/// <summary>
		/// Counts the number of pixels inside the region.
		/// </summary>
		static public int GetArea(Bitmap bitmap, Region region)
		{
			// A null region counts as area 0, whereas GetBounds treats null as the whole image.
			if (region == null)
			{
				return 0;
			}
			else
			{
				// The bounds need a Graphics, which an indexed bitmap cannot give: a 1x1 bitmap
				// gives one.
				Bitmap measure = new Bitmap(1, 1);
				Graphics g = Graphics.FromImage(measure);
				int area = 0;

				// Get the bounding rectangle: inside this rectangle, we will scan vertically
				// for each x-value.
				Rectangle rectBounds = Rectangle.Ceiling(region.GetBounds(g));

				// Sweep
				for (int y = 0; y < rectBounds.Height; y += 1)
				{
					for (int x = 0; x < rectBounds.Width; x += 1)
					{
						// Each integer point in the ceiling bounding box is tested, so the cost
						// grows with the box area.
						if (region.IsVisible(x + rectBounds.X, y + rectBounds.Y))
						{
							area += 1;
						}
					}
				}
				
				g.Dispose();
				measure.Dispose();
				return area;
			}
		}

		/// <summary>
		/// Scales the region up or down using a matrix. Use curCropRcgn.Clone() and keep
		/// the result in a clone, otherwise your original data will be lost.
		/// </summary>
		/// <param name="region"></param>
		/// <param name="scale"></param>
		static public void Scale(Region region, float scale)
		{
			Matrix m = new Matrix();
			m.Scale(scale, scale);
			// Transform changes the region in place.
			region.Transform(m);
			m.Dispose();
		}

		static public Region FromImage(Bitmap mask)
		{
			return Image1.ToRegion(mask);
		}

		static public bool Contains(Region outerRgn, Region innerRgn, Graphics g)
		{
			Region intersectionRgn = outerRgn.Clone();
			Region innerCopy = innerRgn.Clone();
			intersectionRgn.Intersect(innerCopy);
			// What remains of inner after removing its overlap with outer lies outside outer. If
			// nothing remains, outer fully contains inner.
			innerCopy.Exclude(intersectionRgn);
			if (innerCopy.IsEmpty(g))
			{
				innerCopy.Dispose();
				intersectionRgn.Dispose();
				return true;
			}
			else
			{
				innerCopy.Dispose();
				intersectionRgn.Dispose();
				return false;
			}
		}
	}
}
