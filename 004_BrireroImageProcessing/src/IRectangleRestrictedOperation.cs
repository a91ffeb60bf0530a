/*
 * Declares a Rectangle property, with get and set, for operations to expose.
 */
using System.Drawing;

namespace Brirero.ImageProcessing{
	public interface IRectangleRestrictedOperation{

		Rectangle Rectangle { get; set; }
	}

}
