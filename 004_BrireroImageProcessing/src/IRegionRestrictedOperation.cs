/*
 * Declares a Region property, with get and set, for operations to expose.
 */
using System.Drawing;

namespace Brirero.ImageProcessing{
	public interface IRegionRestrictedOperation{

		Region Region { get; set; }
	}

}
