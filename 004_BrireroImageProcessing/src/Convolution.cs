/*
 * Builds small square weight matrices for blurring and edge detection and slides them over 24-bit
 * RGB or 8-bit indexed bitmaps. CreateKernel turns a KernelType and a size into a Kernel value
 * that holds the weights, an Offset given as a fraction of full scale, and an absolute-value
 * switch. A Filter holds one such Kernel together with an optional Rectangle and a gamma flag.
 * Filter.Apply on a Bitmap makes a blank copy, locks both bitmaps and passes their BitmapData to
 * the unsafe overload. For the two handled formats, that overload computes each output pixel in
 * the loop rectangle from the edge-clamped neighbourhood of the same position in the source.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
    /// <summary>
    /// Convolution kernels and filter.
    /// </summary>
    public class Convolution
    {
        #region public enums and structs
        /// <summary>
        /// Types of standard kernels
        /// </summary>
        public enum KernelType
        {
            /// <summary>
            /// Each member selects one branch of CreateKernel. Members ending in Magnitude get
            /// TakeAbsoluteValue and no offset, while the signed Sobel, HighPass and Laplacian
            /// kernels get Offset 0.5, so that a zero response lands on mid-grey.
            /// </summary>
            Blur, GaussianBlur,
            GradientSobelHorizontal,
            GradientSobelVertical,
            GradientSobelHorizontalMagnitude,
            GradientSobelVerticalMagnitude,
            HighPass, HighPassMagnitude,
            Laplacian, LaplacianMagnitude,
            LaplacianOfGaussian
        }
        /// <summary>
        /// Specification of a kernel: a matrix with a condition whether only positive values are taken of both negative and positive among with an offset.
        /// </summary>
        /// <remarks>
        /// Application of a filter: the grey value of a pixel becomes the sum of the grey values of the pixels in the window around the pixel multiplied by the kernel values. 
        /// If TakeAbsoluteValue is true, the absolute value of this sum is taken, otherwise, the number is added to the products of the grey values with the kernel values.<br/>
        /// Magnitude kernels calculate an overall slope in a certain direction from the difference between the values of pixels in that direction and the pixel itself.<br/>
        /// Laplacian kernels may result in negative values. TakeAbsoluteValue is set to <b>true</b> and  Offset to <b>0.0</b> in order to cope with these values.
        /// Thus the sum of values of a kernel measures the rate of change in the values of the pixels in the window. Therefore high values in the output indicate 
        /// strong edges in the image.
        /// </remarks>
        public struct Kernel
        {
            /// <summary>
            /// The matrix defining the influence of each pixel proportional to the pixel values with which it is multiplied.
            /// </summary>
            public double[,] Matrix;
            /// <summary>
            /// Part of the convolution sum.
            /// </summary>
            public double Offset;
            /// <summary>
            /// Defines how to deal with negative sum results.
            /// </summary>
            public bool TakeAbsoluteValue;
        }
        #endregion public enums and structs

        #region public methods - instance methods
        /// <summary>
        /// Creates kernel based on kernel Type
        /// </summary>
        /// <param name="size">The size.</param>
        /// <param name="type">The type.</param>
        /// <returns></returns>
        public static Kernel CreateKernel(int size, KernelType type)
        {
            // A new struct starts with Offset 0, TakeAbsoluteValue false and a null Matrix, so a
            // type or size that no branch handles returns a kernel without weights.
            Kernel kernel = new Kernel();
            int i, j;
            // c is the index of the centre cell and sigma grows with the window. For example, size
            // 5 gives c = 2 and sigma = 1.25, and size 3 gives c = 1 and sigma = 0.75.
            int c = size / 2;
            double sigma = size / 4.0;
            // K scales every Gaussian and LoG entry, but both branches then divide by a sum built
            // from those same entries, so K cancels out of the final weights.
            double K = 7.4;
            // Only one case runs per call, so the branches that accumulate into sum start from
            // zero.
            double sum = 0;

            switch (type)
            {
                case KernelType.Blur:
                    #region Blur
                    kernel.Matrix = new double[size, size];
                    // Every weight is 1/(size*size), for example 1/9 for size 3, so the weights
                    // total 1 and a uniform area keeps its value.
                    sum = size * size;
                    kernel.TakeAbsoluteValue = false;
                    for (i = 0; i < size; i++)
                    {
                        for (j = 0; j < size; j++)
                        {
                            kernel.Matrix[i, j] = 1 / sum;
                        }
                    }

                    #endregion Blur
                    break;
                case KernelType.GaussianBlur:
                    #region GaussianBlur
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = false;
                    for (i = 0; i < size; i++)
                    {
                        for (j = 0; j < size; j++)
                        {
                            // Weights fall off with the squared distance from the centre. For size
                            // 3, where 2*sigma^2 = 1.125, the centre gets K, the four edge cells
                            // about 0.411K and the corners about 0.169K.
                            kernel.Matrix[i, j] = K * Math.Exp(-(Math.Pow(i - c, 2) + Math.Pow(j - c, 2)) / (2 * Math.Pow(sigma, 2)));
                            sum += kernel.Matrix[i, j];
                        }
                    }
                    // The matrix is passed to Algebra.Multiply as both source and target with the
                    // factor 1/sum, which brings the weights to a total of 1. For size 3 this
                    // gives roughly 0.301 at the centre, 0.124 at the edges and 0.051 at the
                    // corners.
                    Algebra.Multiply(kernel.Matrix, 1 / sum, kernel.Matrix);
                    #endregion GaussianBlur
                    break;
                // Apply does not flip the matrix, so column 0 weights the left neighbours and the
                // last column the right ones. The response is therefore the left side minus the
                // right side.
                case KernelType.GradientSobelHorizontal:
                    #region GradientSobelHorizontal
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = false;
                    // For size 3 the absolute weights total 1, so byte sums lie in -127.5..127.5,
                    // and adding 0.5*255 maps them onto 0..255 with a flat area at 127.5.
                    kernel.Offset = 0.5;
                    for (i = 0; i < size; i++)
                    {
                        kernel.Matrix[i, 0] = 1.0 / 6;
                    }
                    for (i = 0; i < size; i++)
                    {
                        kernel.Matrix[i, size - 1] = -1.0 / 6;
                    }
                    #endregion GradientSobelHorizontal
                    break;
                // Same layout as the horizontal kernel but built on rows, so the response is the
                // top row minus the bottom row.
                case KernelType.GradientSobelVertical:
                    #region GradientSobelVertical
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = false;
                    kernel.Offset = 0.5;
                    for (j = 0; j < size; j++)
                    {
                        kernel.Matrix[0, j] = 1.0 / 6;
                    }
                    for (j = 0; j < size; j++)
                    {
                        kernel.Matrix[size - 1, j] = -1.0 / 6;
                    }
                    #endregion GradientSobelVertical
                    break;
                // The weights are twice those of the signed version, and no offset is added. For
                // size 3 the byte sums span -255..255, and taking the absolute value folds them
                // into 0..255.
                case KernelType.GradientSobelHorizontalMagnitude:
                    #region GradientSobelHorizontalMagnitude
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = true;
                    for (i = 0; i < size; i++)
                    {
                        kernel.Matrix[i, 0] = 1.0 / 3;
                    }
                    for (i = 0; i < size; i++)
                    {
                        kernel.Matrix[i, size - 1] = -1.0 / 3;
                    }
                    #endregion GradientSobelHorizontal
                    break;
                // Like the horizontal magnitude kernel, but on the top and bottom rows.
                case KernelType.GradientSobelVerticalMagnitude:
                    #region GradientSobelVertical
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = true;
                    for (j = 0; j < size; j++)
                    {
                        kernel.Matrix[0, j] = 1.0 / 3;
                    }
                    for (j = 0; j < size; j++)
                    {
                        kernel.Matrix[size - 1, j] = -1.0 / 3;
                    }
                    #endregion GradientSobelVertical
                    break;
                case KernelType.HighPass:
                    #region HighPass
                    kernel.TakeAbsoluteValue = false;
                    kernel.Offset = 0.5;
                    // Only sizes 3 and 5 are handled here; for any other size Matrix stays null.
                    switch (size)
                    {
                        case 3:
                            // Worked example on a uniform area of value 90: 90*(1/2 - 8/18) = 5,
                            // plus the offset of 127.5, gives 132.5.
                            kernel.Matrix = new double[,]{
                                {-1.0/18,-1.0/18,-1.0/18},
                                {-1.0/18, 1.0/2,-1.0/18},
                                {-1.0/18,-1.0/18,-1.0/18}};
                            break;
                        case 5:
                            kernel.Matrix = new double[,]{
                                 {0.0 ,-1.0/46, -1.0/46,-1.0/46, 0.0 },
                                 {-1.0/46,  2.0/46,-4.0/46, 2.0/46,-1.0/46},
                                 { 1.0/46, -4.0/46,13.0/46,-4.0/46, 1.0/46},
                                 {0.0, -1.0/46, -1.0/46,-1.0/46, 0.0 },
                                 {-1.0/46,  2.0/46,-4.0/46, 2.0/46,-1.0/46}};
                            break;
                    }
                    #endregion HighPass
                    break;
                // Each weight is twice the matching HighPass weight (1/9 for 1/18, 1 for 1/2, x/23
                // for x/46), with the absolute value taken instead of an offset. Only sizes 3 and
                // 5 set Matrix.
                case KernelType.HighPassMagnitude:
                    #region HighPassMagnitude
                    kernel.Offset = 0.0;
                    kernel.TakeAbsoluteValue = true;
                    switch (size)
                    {
                        case 3:
                            kernel.Matrix = new double[,]{
                                {-1.0/9,-1.0/9,-1.0/9},
                                {-1.0/9, 1.0/1,-1.0/9},
                                {-1.0/9,-1.0/9,-1.0/9}};
                            break;
                        case 5:
                            kernel.Matrix = new double[,]{
                                 {0.0 ,-1.0/23, -1.0/23,-1.0/23, 0.0 },
                                 {-1.0/23,  2.0/23,-4.0/23, 2.0/23,-1.0/23},
                                 { 1.0/23, -4.0/23,13.0/23,-4.0/23, 1.0/23},
                                 {0.0, -1.0/23, -1.0/23,-1.0/23, 0.0 },
                                 {-1.0/23,  2.0/23,-4.0/23, 2.0/23,-1.0/23}};
                            break;
                    }
                    #endregion HighPassMagnitude
                    break;
                case KernelType.Laplacian:
                    #region Laplacian
                    // In both sizes the weights total zero (1/2 - 4/8 and 1/2 - 24/48), so a flat
                    // area yields only the offset, 127.5, which Math.Round in the 24-bit path
                    // turns into 128.
                    kernel.Offset = 0.5;
                    kernel.TakeAbsoluteValue = false;
                    switch (size)
                    {
                        case 3:
                            kernel.Matrix = new double[,]{
                                {0.0,-1.0/8,0.0},
                                {-1.0/8, 1.0/2,-1.0/8},
                                {0.0,-1.0/8, 0.0}};
                            break;
                        case 5:
                            kernel.Matrix = new double[,]{
                                {-1.0/48,-1.0/48,-1.0/48,-1.0/48, -1.0/48},
                                {-1.0/48,-1.0/48,-1.0/48,-1.0/48, -1.0/48},
                                {-1.0/48,-1.0/48, 1.0/2 ,-1.0/48, -1.0/48},
                                {-1.0/48,-1.0/48,-1.0/48,-1.0/48, -1.0/48},
                                {-1.0/48,-1.0/48,-1.0/48,-1.0/48, -1.0/48}};
                            break;
                    }
                    #endregion Laplacian
                    break;
                case KernelType.LaplacianMagnitude:
                    #region LaplacianMagnitude
                    // The weights are twice the Laplacian ones and still total zero, so a flat
                    // area gives 0 and any change gives a positive value after the absolute value.
                    kernel.Offset = 0.0;
                    kernel.TakeAbsoluteValue = true;
                    switch (size)
                    {
                        case 3:
                            kernel.Matrix = new double[,]{
                                {0.0,-1.0/4,0.0},
                                {-1.0/4, 1.0,-1.0/4},
                                {0.0,-1.0/4, 0.0}};
                            break;
                        case 5:
                            kernel.Matrix = new double[,]{
                                {-1.0/24,-1.0/24,-1.0/24,-1.0/24, -1.0/24},
                                {-1.0/24,-1.0/24,-1.0/24,-1.0/24, -1.0/24},
                                {-1.0/24,-1.0/24, 1.0 ,-1.0/24, -1.0/24},
                                {-1.0/24,-1.0/24,-1.0/24,-1.0/24, -1.0/24},
                                {-1.0/24,-1.0/24,-1.0/24,-1.0/24, -1.0/24}};
                            break;
                    }
                    #endregion LaplacianMagnitude
                    break;
                case KernelType.LaplacianOfGaussian:
                    #region LaplacianOfGaussian
                    kernel.Matrix = new double[size, size];
                    kernel.TakeAbsoluteValue = false;
                    for (i = 0; i < size; i++)
                    {
                        for (j = 0; j < size; j++)
                        {
                            // rsq is the squared distance scaled by 2*sigma^2, and the weight
                            // changes sign where rsq passes 1. For size 5, where 2*sigma^2 =
                            // 3.125, the inner 3x3 block (rsq up to 0.64) is positive and the
                            // outer ring (rsq from 1.28) is negative.
                            double rsq = (Math.Pow(i - c, 2) + Math.Pow(j - c, 2)) / (2 * Math.Pow(sigma, 2));
                            kernel.Matrix[i, j] = K * (1 - rsq) * Math.Exp(-rsq);
                            // The absolute values are summed, so after scaling the magnitudes of
                            // all weights total 1, while the signed total is not zero.
                            sum += Math.Abs(kernel.Matrix[i, j]);
                        }
                    }
                    Algebra.Multiply(kernel.Matrix, 1 / sum, kernel.Matrix);
                    #endregion LaplacianOfGaussian
                    break;
            }
            return kernel;
        }
        /// <summary>
        /// Bitmaps the blur.
        /// </summary>
        /// <param name="image">The image.</param>
        /// <param name="size">The size.</param>
        /// <returns></returns>
        public static Bitmap Blur(Bitmap image, int size, bool gammaCorrection)
        {
            // Returns a new bitmap; the source is only read. Size and gamma flag go to a
            // GaussianBlur filter whose Rectangle is left at its default.
            Convolution.Filter Gfilter = new Convolution.Filter(size, KernelType.GaussianBlur);
            Gfilter.GammaCorrection = gammaCorrection;
            return Gfilter.Apply(image);
        }
        #endregion public methods - instance methods

        /// <summary>
        /// Filter class to apply operation
        /// </summary>
        public class Filter : IUnaryOperation, IUnaryChainableOperation, IRectangleRestrictedOperation
        {
            #region private fields
            /// <summary>
            /// Left empty unless set; Apply passes it with the source data to Util.LoopRectangle to
            /// get the bounds it loops over.
            /// </summary>
            private Rectangle rectangle;
            private Kernel kernel;
            /// <summary>
            /// Only the 24-bit path reads this flag; 8-bit images are always filtered on their raw
            /// byte values.
            /// </summary>
            private bool gammaCorrection = true;
            #endregion private fields

            #region constructors
            /// <summary>
            /// Leaves the kernel at its default with a null Matrix, so Kernel must be assigned
            /// before any Apply call.
            /// </summary>
            public Filter() { }
            /// <summary>
            /// Initializes a new instance of the <see cref="Filter"/> class.
            /// </summary>
            /// <param name="size">The size.</param>
            /// <param name="type">The type.</param>
            public Filter(int size, KernelType type)
                : this(CreateKernel(size, type)) { }
            /// <summary>
            /// Initializes a new instance of the <see cref="Filter"/> class.
            /// </summary>
            /// <param name="kernel">The kernel.</param>
            public Filter(Kernel kernel)
            {
                // Kernel is a struct, so its fields are copied here, but Matrix is an array and
                // stays shared with the caller's kernel.
                this.kernel = kernel;
            }
            #endregion constructors

            #region public properties
            /// <summary>
            /// Gets or sets the rectangle.
            /// </summary>
            /// <value>The rectangle.</value>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { rectangle = value; }
            }
            /// <summary>
            /// Gets or sets the kernel.
            /// </summary>
            /// <value>The kernel.</value>
            public Kernel Kernel
            {
                // The getter returns a copy of the struct, so changing Offset or TakeAbsoluteValue
                // on the returned value has no effect until it is assigned back through the
                // setter.
                get { return kernel; }
                set { kernel = value; }
            }
            /// <summary>
            /// Gets or sets a value indicating whether [gamma correction].
            /// </summary>
            /// <value><c>true</c> if [gamma correction]; otherwise, <c>false</c>.</value>
            /// <remarks>Default value is set to true. Set it to false to disable gamma correction.</remarks>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }
            #endregion public properties

            #region public methods
            /// <summary>
            /// Applieds the specified source.
            /// </summary>
            /// <param name="source">The source.</param>
            /// <returns></returns>
            public Bitmap Apply(Bitmap source)
            {
                // The destination comes from Image.BlankCopy and receives the result; the source
                // bitmap is not written.
                Bitmap destination = Image.BlankCopy(source);
                this.Apply(source, destination);
                return destination;
            }
            /// <summary>
            /// Filter methods
            /// </summary>
            /// <param name="source">The source.</param>
            /// <param name="destination">The destination.</param>
            public void Apply(Bitmap source, Bitmap destination)
            {
                // Both bitmaps are locked with the source's dimensions, and pixels are later
                // written using the source's pixel format. The destination is therefore expected
                // to be at least as large as the source and to share its format.
                Rectangle fullImageRectangle = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(fullImageRectangle, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData destinationData = destination.LockBits(fullImageRectangle, ImageLockMode.ReadWrite, destination.PixelFormat);
                Apply(sourceData, destinationData);
                source.UnlockBits(sourceData);
                destination.UnlockBits(destinationData);
            }
            /// <summary>
            /// Applies the specified image source data.
            /// </summary>
            /// <param name="sourceData">The image source data.</param>
            /// <param name="destinationData">The image destination data.</param>
            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                // Paired with the call at the end of this method under the same label, so both run
                // around the whole pixel loop.
                SystemUtil.Timing(true, "Convolution");
                byte* scanline, newscanline, pixel, newpixel;
                int x, y, i, j, k;
                // r is the half-width taken from the first dimension and n the window actually
                // used. A 3x3 matrix gives r = 1 and n = 3, a 5x5 gives r = 2 and n = 5, and a 4x4
                // gives r = 1 and n = 3, so only its top-left 3x3 is read.
                int r = kernel.Matrix.GetUpperBound(0) / 2;
                int n = 2 * r + 1;

                // find boundaries
                Rectangle rect = Util.LoopRectangle(rectangle, sourceData);

                scanline = (byte*)sourceData.Scan0.ToPointer();
                newscanline = (byte*)destinationData.Scan0.ToPointer();

                // Only the source format is checked. A format other than 24-bit RGB or 8-bit
                // indexed matches no case and leaves the destination unwritten.
                switch (sourceData.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        double[] sum = new double[3];
                        int[] rgb = new int[3];
                        double[] linearRgb = new double[3];
                        double[] inversegammascale = null;
                        double clipvalue;

                        // clipvalue is the full-scale value of the domain the sums are built in:
                        // 1.0 for gamma-corrected values and 255 for raw bytes. It turns Offset
                        // 0.5 into either 0.5 or 127.5.
                        if (gammaCorrection)
                        {
                            clipvalue = 1.0;
                            inversegammascale = ColorUtil.GetInverseGammaLUT();
                        }
                        else
                        {
                            clipvalue = 255.0;
                        }
                        for (y = rect.Top; y < rect.Bottom; y++)
                        {
                            // Destination row start for this y, moved to rect.Left. Each output
                            // pixel then advances it by 3 bytes, while source pixels are addressed
                            // afresh for every kernel cell.
                            newpixel = newscanline + y * destinationData.Stride + rect.Left * 3;

                            for (x = rect.Left; x < rect.Right; x++)
                            {
                                sum[2] = 0;
                                sum[1] = 0;
                                sum[0] = 0;
                                for (i = 0; i < n; i++)  // row
                                {
                                    for (j = 0; j < n; j++)  // column
                                    {
                                        if (kernel.Matrix[i,j] != 0) // to speed up and avoid addressing outside computer memory when 3x3 used in 5x5 way.
                                        {
                                            // Kernel cell (i, j) reads the source at column x + j
                                            // - r and row y + i - r. Clamping jj and ii to [r,
                                            // size - 1 + r] keeps that read inside 0..Width-1 and
                                            // 0..Height-1, so border pixels are repeated. For
                                            // example, x = 0, j = 0, r = 1 reads column 0.
                                            int jj = x + j;
                                            if (jj < r) jj = r;
                                            if (jj > sourceData.Width - 1 + r) jj = sourceData.Width - 1 + r;
                                            int ii = y + i;
                                            if (ii < r) ii =r;
                                            if(ii> sourceData.Height-1+r)ii=sourceData.Height-1+r;

                                            // After clamping, subtracting r turns jj and ii back
                                            // into source coordinates; each 24-bit pixel takes 3
                                            // bytes.
                                            pixel = scanline + (ii-r) * sourceData.Stride + (jj-r) * 3;
                                            Image24.GetPixel(pixel, rgb);
                                            // With gamma correction, each sample is converted
                                            // through the inverse gamma table before weighting, so
                                            // the weighted sum is formed on converted values
                                            // instead of on the stored bytes.
                                            if (gammaCorrection)
                                            {
                                                ColorUtil.GammaRGBToRGB(rgb, linearRgb, inversegammascale);
                                                sum[2] += linearRgb[2] * kernel.Matrix[i, j];
                                                sum[1] += linearRgb[1] * kernel.Matrix[i, j];
                                                sum[0] += linearRgb[0] * kernel.Matrix[i, j];
                                            }
                                            else
                                            {
                                                sum[2] += rgb[2] * kernel.Matrix[i, j];
                                                sum[1] += rgb[1] * kernel.Matrix[i, j];
                                                sum[0] += rgb[0] * kernel.Matrix[i, j];
                                            }
                                        }
                                    }
                                }
                                // The offset is added before the absolute value is taken. For the
                                // Magnitude kernels the offset is 0, so this reduces to the plain
                                // absolute value of the sum.
                                if (kernel.TakeAbsoluteValue)
                                {
                                    for (k = 0; k < 3; k++)
                                    {
                                        sum[k] = Math.Abs(sum[k] + kernel.Offset * clipvalue);
                                    }
                                }
                                else
                                {
                                    for (k = 0; k < 3; k++)
                                    {
                                        sum[k] += kernel.Offset * clipvalue;
                                    }
                                }
                                if (gammaCorrection)
                                {
                                    // Converts the weighted sums back from the gamma-corrected
                                    // domain into rgb before the pixel is written.
                                    ColorUtil.RGBToGammaRGB(sum, rgb);
                                }
                                else
                                {
                                    for (k = 0; k < 3; k++)
                                    {
                                        // Math.Round uses round-half-to-even by default, so a flat
                                        // Laplacian area at 127.5 becomes 128.
                                        rgb[k] = (int)Math.Round(sum[k]);
                                    }
                                }
                                // The channels are written back in the same order Image24.GetPixel
                                // filled them, so the channel order is kept.
                                Image24.SetPixel(newpixel, rgb);
                                newpixel += 3;
                            }
                        }
                        break;
                    // The stored byte is treated as a grey level; the palette is not consulted,
                    // and the offset is always scaled by 255.
                    case PixelFormat.Format8bppIndexed:
                        double gsum;
                        for (y = rect.Top; y < rect.Bottom; y++)
                        {
                            newpixel = newscanline + y * destinationData.Stride + rect.Left;
                            for (x = rect.Left; x < rect.Right; x++)
                            {
                                gsum = 0;
                                for (i = 0; i < n; i++)  // row
                                {
                                    for (j = 0; j < n; j++)  // column
                                    {
                                        if (kernel.Matrix[i, j] != 0) // to speed up and avoid addressing outside computer memory when 3x3 used in 5x5 way.
                                        {
                                            int jj = x + j;
                                            if (jj < r) jj = r;
                                            if (jj > sourceData.Width - 1 + r) jj = sourceData.Width - 1 + r;
                                            int ii = y + i;
                                            if (ii < r) ii = r;
                                            if (ii > sourceData.Height - 1 + r) ii = sourceData.Height - 1 + r;

                                            pixel = scanline + (ii - r) * sourceData.Stride + (jj - r);
                                            // Each non-zero weight multiplies the raw byte at the
                                            // clamped position, as in the 24-bit path.
                                            gsum += *pixel * kernel.Matrix[i, j];
                                        }
                                    }
                                }
                                // As in the 24-bit path, the offset (0.5 gives 127.5) is added
                                // before the absolute value. Image.ToByte then turns the result
                                // into the stored byte.
                                if (kernel.TakeAbsoluteValue)
                                {
                                    *newpixel = Image.ToByte(Math.Abs(gsum + kernel.Offset * 255.0));
                                    newpixel += 1;
                                }
                                else
                                {
                                    *newpixel = Image.ToByte(gsum + kernel.Offset * 255.0);
                                    newpixel += 1;
                                }

                            }
                        }
                        break;
                }
                // Ends the timing started at the top of the method under the same label.
                SystemUtil.Timing(false, "Convolution");
            }
            #endregion public methods
        }
    }
}
