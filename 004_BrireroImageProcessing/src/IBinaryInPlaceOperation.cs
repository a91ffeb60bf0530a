/*
 * Declares an in-place operation that takes two Bitmaps and returns nothing.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IBinaryInPlaceOperation{

		void ApplyInPlace(Bitmap source1, Bitmap source2);

	}

}
