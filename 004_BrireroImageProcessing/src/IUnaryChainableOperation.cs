/*
 * Declares a one-input operation from source BitmapData to destination BitmapData that returns
 * nothing.
 */
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing{
	public interface IUnaryChainableOperation{

		void Apply(BitmapData sourceData, BitmapData destinationData);

	}

}
