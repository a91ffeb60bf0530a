/*
 * Declares a one-input operation that either returns a Bitmap or takes a destination Bitmap.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IUnaryOperation{

		Bitmap Apply(Bitmap source);

		void Apply(Bitmap source, Bitmap destination);

	}

}
