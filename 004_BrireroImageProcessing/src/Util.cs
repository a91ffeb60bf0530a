using System.Runtime.InteropServices;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
    /// <summary>
    /// Internal helpers for the image operations.
    /// </summary>
    public class Util
    {
        /// <summary>
        /// This is a raw memory copy from kernel32. The byte count must not exceed either buffer.
        /// </summary>
        [DllImport("kernel32.dll", EntryPoint="CopyMemory", SetLastError=true, CallingConvention=CallingConvention.StdCall)] internal static extern unsafe void CopyMemory(void* PtrOut,void* PtrIn, int iByteCount);
        /// <summary>
        /// Copies the input array to a new array of length 3.
        /// </summary>
        internal static double[] ToTriplet(double[] input)
        {
            // Any length other than 1 is cloned as it is, so callers that read indices 0..2 need
            // arrays of length 1 or 3.
            if (input.GetLength(0) != 1)
                return (double[])input.Clone();

            // A single value fills all three channels. The result is a new array, so changes to it
            // never reach the caller's array.
            return new double[3] {input[0], input[0], input[0]};
        }

        /// <summary>
        /// Copies the input array to a new array of length 3.
        /// </summary>
        internal static int[] ToTriplet(int[] input)
        {
            if (input.GetLength(0) != 1)
                return (int[])input.Clone();

            return new int[3] {input[0], input[0], input[0]};
        }

        /// <summary>
        /// Returns the intersection a <see cref="BitmapData"/> object with the given (local) rectangle.
        /// </summary>
        /// <param name="localRectangle">The local rectangle.</param>
        /// <param name="data">The <see cref="BitmapData"/> object.</param>
        /// <returns>The intersection between the local rectangle and the image rectangle.</returns>
        internal static Rectangle LoopRectangle(Rectangle localRectangle, BitmapData data)
        {
            // An empty rectangle selects the whole image.
            if (localRectangle.IsEmpty)
                return new Rectangle(0, 0, data.Width, data.Height);
            // Clipping keeps the loops inside the locked bits. A rectangle outside the image gives
            // an empty result, so no pixel is visited.
            return Rectangle.Intersect(
                new Rectangle(0, 0, data.Width, data.Height), 
                localRectangle);
        }

        /// <summary>
        /// Returns the intersection between the image and a local rectangle.
        /// </summary>
        /// <param name="localRectangle">The local rectangle.</param>
        /// <param name="image">The image.</param>
        /// <returns>Intersection between the local rectangle and the image rectangle.</returns>
        internal static Rectangle LoopRectangle(Rectangle localRectangle, Bitmap image)
        {
            // This does the same as the BitmapData overload but takes its size from the Bitmap.
            if (localRectangle.IsEmpty)
                return new Rectangle(0, 0, image.Width, image.Height);
            return Rectangle.Intersect(
                new Rectangle(0, 0, image.Width, image.Height), 
                localRectangle);
        }
    }
}
