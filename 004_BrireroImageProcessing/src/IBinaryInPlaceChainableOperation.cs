/*
 * Declares an in-place operation on two images, taking either whole Bitmaps or their BitmapData.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IBinaryInPlaceChainableOperation{

		void ApplyInPlace(Bitmap source1, Bitmap source2);

		void ApplyInPlace(BitmapData source1Data, BitmapData source2Data);

	}

}
