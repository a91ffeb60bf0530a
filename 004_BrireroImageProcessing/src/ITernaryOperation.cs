/*
 * Declares a three-input operation that either returns a Bitmap or takes a destination Bitmap as a
 * fourth argument.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface ITernaryOperation{

		Bitmap Apply(Bitmap source1, Bitmap source2, Bitmap source3);

		void Apply(Bitmap source1, Bitmap source2, Bitmap source3, Bitmap destination);

	}

}
