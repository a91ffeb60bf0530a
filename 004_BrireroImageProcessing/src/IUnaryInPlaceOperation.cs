/*
 * Declares an in-place operation on a single Bitmap that returns nothing.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IUnaryInPlaceOperation{

		void ApplyInPlace(Bitmap source);

	}

}
