/*
 * Declares a two-input operation that either returns a Bitmap or takes a destination Bitmap as a
 * third argument.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IBinaryOperation{

		Bitmap Apply(Bitmap source1, Bitmap source2);

		void Apply(Bitmap source1, Bitmap source2, Bitmap destination);

	}

}
