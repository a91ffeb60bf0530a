/*
 * Applies a rank filter, with the median as its 50th-percentile case, and a per-pixel polynomial
 * colour transform to System.Drawing bitmaps by locking pixel memory and walking it with pointers.
 * Both filters use the same call chain: the Bitmap overloads lock the bits and hand the BitmapData
 * to an overload that does the pixel work, and the one-argument Apply returns a new bitmap. Rank
 * reads the source and writes a separate destination, so neighbouring values it reads are not yet
 * filtered. PolynomialTransform first copies into the destination and then rewrites those pixels
 * in place. Rank handles 24-bit RGB and 8-bit indexed data, PolynomialTransform only 24-bit RGB,
 * and other formats raise ArgumentException.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using Brirero.ImageProcessing;

namespace Brirero.ImageProcessing
{
    /// <summary>Nonlinear filtering and transformations</summary>
    public class NonLinear
    {
        /// <summary>Generate a blank image and perform a median on the source</summary>
        /// <param name="image">Source image</param>
        /// <param name="windowSize">Size of the window around the pixel</param>
        /// <returns>The median filtered image</returns>
        public static Bitmap Median(Bitmap image, Size windowSize)
        {
            // A median is a rank filter that picks the middle of the sorted window values.
            Rank rank = new Rank();
            rank.Percentile = 50;
            rank.WindowSize = windowSize;

            return rank.Apply(image);
        }


        /// <summary>Rank filtertype</summary>
        public class Rank : IUnaryOperation, IUnaryChainableOperation
        {
            /// <summary>
            /// Defaults give a 3x3 median when the filter is used without setting either property.
            /// </summary>
            int percentile = 50;
            Size windowSize = new Size(3,3);

            /// <summary>Constructor</summary>
            public Rank()
            {

            }

            /// <summary>
            /// Rank position as a percent of the sorted window values: 0 picks the minimum, 50 the
            /// median and 100 the maximum. The value is stored unchecked, and Apply needs it within
            /// 0 to 100 to stay inside its sample buffers.
            /// </summary>
            public int Percentile
            {
                get
                {
                    return this.percentile;
                }
                set
                {
                    this.percentile =  value;
                }
            }

            /// <summary>
            /// Width and height of the neighbourhood; each output pixel ranks Width*Height samples.
            /// </summary>
            public Size WindowSize
            {
                get
                {
                    return this.windowSize;
                }
                set
                {
                    this.windowSize =  value;
                }
            }


            /// <summary>Apply this unary operation to the source bitmap</summary>
            /// <param name="source">Source bitmap</param>
            /// <returns>Resulting bitmap with same format as source</returns>
            public Bitmap Apply(Bitmap source)
            {
                // The new bitmap is filled by the two-bitmap overload below.
                Bitmap destination = Image.BlankCopy(source);
                Apply(source,destination);

                return destination;
            }


            /// <summary>Apply this unary operation to the source bitmap</summary>
            /// <param name="source">Source image</param>
            /// <param name="destination">Destination image that has the same height
            /// and width as the source and has already been reserved memory</param>
            public void Apply(Bitmap source, Bitmap destination)
            {
                // Both bitmaps are locked with a rectangle taken from the source size, so the
                // destination must be at least as large.
                Rectangle bounds = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(bounds,
                    ImageLockMode.ReadOnly,
                    source.PixelFormat);

                BitmapData destinationData = destination.LockBits(bounds,
                    ImageLockMode.ReadWrite,
                    destination.PixelFormat);

                try
                {
                    Apply(sourceData, destinationData);
                }
                finally
                {
                    source.UnlockBits(sourceData);
                    // Both bitmaps must be unlocked even if the filter fails, or later
                    // LockBits calls on them fail.
                    destination.UnlockBits(destinationData);
                }
            }


            /// <summary>Apply this unary operation to the imageData</summary>
            /// <param name="sourceData">Image data of this source</param>
            /// <param name="destinationData">Image data of destination that has the
            /// same height, width and pixelformat as the source.</param>
            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                // Scan0 addresses are kept as integers so that a row offset of y*Stride bytes can
                // be added before casting to a pointer.
                long pSource = sourceData.Scan0.ToInt64();
                long pDestination = destinationData.Scan0.ToInt64();

                // Offset of the window's anchor from its top-left corner. For a 3x3 window it is
                // (1,1), so the window covers x-1..x+1 and y-1..y+1. A width of 4 also gives 1, so
                // the window then reaches two pixels to the right and one to the left.
                Point point0 = new Point((windowSize.Width-1)/2, ((windowSize.Height-1)/2));

                int n = windowSize.Height*windowSize.Width;
                // Index into the sorted samples. For 3x3 at percentile 50, n=9 and
                // r=round(8*50/100.0)=4, the middle of nine values. Percentile 0 gives index 0 and
                // 100 gives index n-1.
                int r =  (int)Math.Round((n-1)*percentile/100.0);

                byte* pCurrentSource;
                byte* pCurrentDestination;
                int x, y, xn, yn, i, j, fj;

                switch (sourceData.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:

                        // Buffers are reused for every pixel. j runs from 0 to n-1 before each
                        // sort, so all n entries are overwritten and no value carries over from
                        // the previous pixel.
                        byte [] dataR = new byte[n];
                        byte [] dataG = new byte[n];
                        byte [] dataB = new byte[n];
                        

                        for(y = 0; y < sourceData.Height; y++)
                        {
                            // Only the row start is computed here. The pointer then advances three
                            // bytes per pixel as the pixels are written.
                            pCurrentDestination = (byte*)(pDestination + y*destinationData.Stride);

                            for(x = 0; x < sourceData.Width; x++)
                            {
                                j = 0;
                                for(yn = 0; yn < windowSize.Height; yn++)
                                {
                                    for(xn = 0; xn < windowSize.Width; xn++)
                                    {
                                        // i and fj are window coordinates shifted by point0;
                                        // subtracting point0 below turns them into image columns
                                        // and rows.
                                        i = x + xn;
                                        fj = y + yn;

                                        // Clamping repeats edge pixels instead of reading outside
                                        // the image. At x=0 with a 3x3 window, xn=0 gives i=0,
                                        // which is raised to 1, and 1-point0.X reads column 0
                                        // again.
                                        if(i < point0.X) i = point0.X;
                                        if(i > sourceData.Width - 1 + point0.X) i = sourceData.Width - 1 + point0.X;

                                        if(fj < point0.Y) fj = point0.Y ;
                                        if(fj > sourceData.Height - 1 + point0.Y) fj = sourceData.Height - 1 + point0.Y ;


                                        // Each 24-bit pixel spans three bytes, so the column is
                                        // multiplied by 3.
                                        pCurrentSource = (byte*)(pSource +
                                            ((fj-point0.Y)*sourceData.Stride + (i-point0.X)*3));

                                        // Format24bppRgb stores each pixel as blue, green, red.
                                        dataB[j] = *(pCurrentSource);
                                        dataG[j] = *(pCurrentSource+1);
                                        dataR[j] = *(pCurrentSource+2);
                                        j++;
                                    }
                                }

                                // Sort in ascending order
                                Array.Sort(dataB);
                                // Each channel is ranked on its own, so the three output bytes can
                                // come from different neighbours and form a colour that no input
                                // pixel had.
                                Array.Sort(dataR);
                                Array.Sort(dataG);

                                // Select the r-th element as it represents the top r% of the data
                                *(pCurrentDestination) = dataB[r];
                                pCurrentDestination++;
                                *(pCurrentDestination) = dataG[r];
                                pCurrentDestination++;
                                *(pCurrentDestination) = dataR[r];
                                pCurrentDestination++;
                            }
                        }
                        break;
                    // Indexed data is ranked by its raw palette index, one byte per pixel,
                    // whatever colours those indices map to.
                    case PixelFormat.Format8bppIndexed:
                        byte [] data = new byte[n];

                        for(y = 0; y < sourceData.Height; y++)
                        {
                            pCurrentDestination = (byte*)(pDestination + y*destinationData.Stride);

                            for(x = 0; x < sourceData.Width; x++)
                            {
                                j = 0;
                                for(yn = 0; yn < windowSize.Height; yn++)
                                {
                                    for(xn = 0; xn < windowSize.Width; xn++)
                                    {
                                        i = x + xn;
                                        fj = y + yn;

                                        if(i < point0.X) i = point0.X;
                                        if(i > sourceData.Width - 1 + point0.X) i = sourceData.Width - 1 + point0.X;

                                        if(fj < point0.Y) fj = point0.Y ;
                                        if(fj > sourceData.Height - 1 + point0.Y) fj = sourceData.Height - 1 + point0.Y ;


                                        // One byte per pixel, so the clamped column is used as the
                                        // byte offset directly.
                                        pCurrentSource = (byte*)(pSource +
                                            ((fj-point0.Y)*sourceData.Stride + (i-point0.X)));

                                        data[j] = *(pCurrentSource);
                                        j++;
                                    }
                                }

                                Array.Sort(data);

                                *(pCurrentDestination) = data[r];
                                pCurrentDestination++;
                            }
                        }
                        break;
                    default:
                        // The destination is written with the same step as the source, so only
                        // these two layouts are handled.
                        throw new ArgumentException("This filter does not support "
                            + sourceData.PixelFormat.ToString());
                }
            }
        }


        /// <summary>Polynomial transform with an optional black and white point correction</summary>
        public class PolynomialTransform : IUnaryOperation, IUnaryInPlaceChainableOperation, IRectangleRestrictedOperation
        {
            /// <summary>
            /// Both arrays are stored by reference, so later changes to them by the caller affect
            /// every later application. LUT goes to ColorUtil.RGBToLUTRGB and transform goes to
            /// ColorUtil.RGBTosRGB.
            /// </summary>
            double [,] LUT;
            double [,] transform;
            /// <summary>
            /// Limits the processed area through Util.LoopRectangle. It stays an empty Rectangle
            /// until the property is set.
            /// </summary>
            Rectangle rectangle;

            /// <summary>Constructor</summary>
            public PolynomialTransform(double [,] LUT, double [,] transform)
            {
                this.LUT = LUT;
                this.transform = transform;

            }

            /// <summary>Rectangle property</summary>
            public Rectangle Rectangle
            {
                get
                {
                    return this.rectangle;
                }
                set
                {
                    this.rectangle =  value;
                }
            }

            /// <summary>Apply this unary operation to the source bitmap</summary>
            /// <param name="source">Source bitmap</param>
            /// <returns>Resulting bitmap with same format as source</returns>
            public Bitmap Apply(Bitmap source)
            {
                // The transform runs on a copy, so the source bitmap is left as it was.
                Bitmap destination = Image.Copy(source);
                ApplyInPlace(destination);

                return destination;
            }


            /// <summary>Apply this unary operation to the source bitmap</summary>
            /// <param name="source">Source image</param>
            /// <param name="destination">Destination image that has the same height
            /// and width as the source and has already been reserved memory</param>
            public void Apply(Bitmap source, Bitmap destination)
            {
                // The source pixels are copied into the destination first, because the transform
                // reads and writes the same buffer.
                Image.CopyData(source, destination);

                ApplyInPlace(destination);
            }


            /// <summary>Apply this unary operation on the source bitmap
            /// and store the result in the source bitmap (in-place)</summary>
            /// <param name="source">Source image</param>
            public void ApplyInPlace(Bitmap source)
            {
                Rectangle bounds = new Rectangle(0, 0, source.Width, source.Height);
                // ReadWrite is needed because each pixel is read and overwritten in the same
                // buffer.
                BitmapData sourceData = source.LockBits(bounds,
                    ImageLockMode.ReadWrite,
                    source.PixelFormat);
                ApplyInPlace(sourceData);
                source.UnlockBits(sourceData);
            }


            /// <summary>Apply the color transform</summary>
            /// <param name="sourceData">Source image data</param>
            public unsafe void ApplyInPlace(BitmapData sourceData)
            {
                // This Timing call is paired with the one at the end, around the pixel loop.
                SystemUtil.Timing(true, "Polynomial transform");
                byte* pCurrentLine;
                byte* pSource0 = (byte*)sourceData.Scan0.ToPointer();

                int x, y, stride = sourceData.Stride;

                // Row and column limits come from the Rectangle property combined with the locked
                // image data.
                Rectangle loop = Util.LoopRectangle(rectangle, sourceData);
                // The gamma table is fetched once and passed to every RGBToGammaRGB call in the
                // loop.
                int [] gamma0 = ColorUtil.GetGammaLUT();

                switch (sourceData.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int [] sRGBg2b;
                        double [] RGBSampleg2b;
                        double [] sRGB = new double[3];

                        sRGBg2b = new int[3];
                        RGBSampleg2b = new double[3];

                        for (y = loop.Top; y < loop.Bottom; y++)
                        {
                            // The row pointer starts at the rectangle's left edge, three bytes per
                            // pixel, and moves in steps of 3 so it stays on pixel boundaries.
                            pCurrentLine = (byte*)(pSource0 + y * stride +
                                loop.Left * 3);

                            for (x = loop.Left; x < loop.Right; x++)
                            {
                                // Per pixel, the stored values go through the LUT, then through
                                // the transform matrix, then are gamma-encoded with gamma0 and
                                // written back to the same three bytes.
                                Image24.GetPixel(pCurrentLine, sRGBg2b);
                                ColorUtil.RGBToLUTRGB(sRGBg2b, RGBSampleg2b, LUT);
                                ColorUtil.RGBTosRGB(RGBSampleg2b, sRGB, transform);
                                ColorUtil.RGBToGammaRGB(sRGB, sRGBg2b, gamma0);
                                Image24.SetPixel(pCurrentLine, sRGBg2b);
                                pCurrentLine += 3;
                            }
                        }
                        break;
                    default:
                        // Only 24-bit RGB data is supported.
                        throw new ArgumentException("This filter does not support "
                            + sourceData.PixelFormat.ToString());
                }
                SystemUtil.Timing(false, "Polynomial transform");
            }
        }
    }
}
