/*
 * Declares an in-place-named operation that takes source and destination data as three BitmapData
 * arguments.
 */
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IBinaryChainableOperation{

		void ApplyInPlace(BitmapData source1Data, BitmapData source2Data, BitmapData destinationData);

	}

}
