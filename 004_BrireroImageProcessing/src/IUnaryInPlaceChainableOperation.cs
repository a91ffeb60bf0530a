/*
 * Declares an in-place one-input operation taking either a Bitmap or its BitmapData.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IUnaryInPlaceChainableOperation{
		
		void ApplyInPlace(Bitmap source);

		void ApplyInPlace(BitmapData sourceData);

	}

}
