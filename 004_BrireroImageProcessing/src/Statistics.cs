using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
    /// <summary>
    /// Statistics class that implements commonly used statistical processed used in image analysis.
    /// </summary>
    public partial class Statistics : IRegionRestrictedOperation, IRectangleRestrictedOperation
    {
        #region fields
        private Bitmap image;
        private Rectangle rectangle;
        private Region region;
        #endregion

        #region constructor
        public Statistics() { }
        /// <summary>
        /// Initializes a new instance of the <see cref="Statistics"/> class.
        /// </summary>
        /// <param name="image">The image.</param>
        /// <remarks>Histograms can be calculated via an instance of this statistics class.</remarks>
        public Statistics(Bitmap image)
        {
            this.image = image;
        }
        #endregion

        #region public property
        /// <summary>
        /// Gets or sets the image.
        /// </summary>
        /// <value>The image.</value>
        public Bitmap Image
        {
            get { return image; }
            set { image = value; }
        }
        /// <summary>
        /// Gets or sets the rectangle of the image to treat.
        /// </summary>
        /// <value>The rectangle.</value>
        public Rectangle Rectangle
        {
            get { return rectangle; }
            set { rectangle = value; }
        }
        /// <summary>
        /// Gets or sets the region.
        /// </summary>
        /// <value>The region.</value>
        public Region Region
        {
            get { return region; }
            set { region = value; }
        }
        #endregion

        #region public methods
        /// <summary>
        /// Calculate the mean of the values of the pixels of the (restricted part) of the image.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="rect">The rectangle</param>
        /// <returns>An array of the mean of each color channel. The number of elements in the array depends on the PixelFormat of the image</returns>
        /// <remarks>It's possible to obtain the rectangle composed of the greatest width of the region. 
        /// Therefore the region is created using GraphicsPath and returned with its GetBounds Method.</remarks>
        static public double[] Mean(Bitmap image, Rectangle rect)
        {
            Statistics statistics = new Statistics(image);
            statistics.Rectangle = rect;
            return statistics.Mean();
        }
        /// <summary>
        /// Calculate the mean of the values of the pixels of the (restricted part) of the image.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="reg">The region, composed of one or more closed paths</param>
        /// <returns>An array of the mean of each color channel. The number of elements in the array depends on the PixelFormat of the image</returns>
        /// <remarks>It's possible to obtain the rectangle composed of the greatest width of the region. 
        /// Therefore the region is created using GraphicsPath and returned with its GetBounds Method.</remarks>
        static public double[] Mean(Bitmap image, Region reg)
        {
            Statistics statistics = new Statistics(image);
            statistics.Region = reg;
            return statistics.Mean();
        }
        /// <summary>
        /// For each of the channels, determine the minimum and maximum values of the image pixels.
        /// </summary>
        /// <param name="image">The image</param>
        /// <returns>An array of arrays for each of the channels. Each of these arrays have 2 elements : minimum and maximum values of the image pixels.</returns>
        static public byte[][] Extrema(Bitmap image)
        {
            Statistics statistics = new Statistics(image);
            return statistics.Extrema();
        }
        /// <summary>
        /// Calculates a histogram of an image.
        /// </summary>
        /// <param name="image">The image</param>
        /// <returns>Returns an array of arrays. Each element of these arrays are the histogram values: the array contains 256 elements.</returns>
        static public int[][] Histogram(Bitmap image)
        {
            Statistics statistics = new Statistics(image);
            return statistics.Histogram();
        }
        /// <summary>
        /// For each channel, a vector of the pixel values of the image along trajectories defined by an array of arrays.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="pts">An array of points</param>
        /// <returns>An array of arrays. Each array represents a padded chord starting at the first point of pt1 and ending at the last point of pt2. For intermediate
        /// points padded chords starting and ending at pt1, pt2 are concatenated.</returns>
        /// <remarks>Uses an application of the algorithm mentioned in this <a
        /// href="http://en.wikipedia.org/w/index.php?title=Line_drawing_algorithm&oldid=332066200">Wiki-article</a></remarks>
        static public int[][] Profile(Bitmap image, PointF[] pts)
        {
            Statistics statistics = new Statistics(image);
            return statistics.Profile(pts);
        }
        /// <summary>
        /// For each of the channels, determine a vector of the pixel values along a line between two points.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="pt1">The pt1.</param>
        /// <param name="pt2">The point2.</param>
        /// <returns>An array of points, each of length equal to the maximum of the difference of the coordinates of pt1 and pt2.</returns>
        static public int[][] Profile(Bitmap image, Point pt1, Point pt2)
        {
            Statistics statistics = new Statistics(image);
            return statistics.Profile(pt1, pt2);
        }
        /// <summary>
        /// For each of the channels, gets the vector of the pixel values of the image along the line y.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="y">The y coordinate.</param>
        /// <returns>An array of arrays.</returns>
        static public int[][] ProfileX(Bitmap image, int y)
        {
            Statistics statistics = new Statistics(image);
            return statistics.ProfileX(y);
        }
        /// <summary>
        /// For each of the channels, gets the vector of the pixel values of the image along the line x.
        /// </summary>
        /// <param name="image">The image</param>
        /// <param name="x">The x coordinate.</param>
        /// <returns>An array of arrays</returns>
        static public int[][] ProfileY(Bitmap image, int x)
        {
            Statistics statistics = new Statistics(image);
            return statistics.ProfileY(x);
        }
        static public Rectangle GetCenterRectangle(Bitmap objBitmap, int iWindowSize)
        {
            // The window is centred with integer division. Example: a 100 by 80 image and a window
            // of 20 give a rectangle at (40, 30) of size 20 by 20. A window larger than the image
            // gives a negative origin.
            return new Rectangle((objBitmap.Width - iWindowSize) / 2, (objBitmap.Height - iWindowSize) / 2, iWindowSize, iWindowSize);
        }
        #endregion

        #region instance methods
        /// <summary>
        /// Calculate the mean of the values of the pixels of the (restricted part) of the image.
        /// </summary>
        /// <returns>An array of the mean of each color channel. The number of elements in the array depends on the PixelFormat of the image</returns>
        /// <remarks>It's possible to obtain the rectangle composed of the greatest width of the region. 
        /// Therefore the region is created using GraphicsPath and returned with its GetBounds Method.
        /// </remarks>
        public unsafe double[] Mean()
        {
            double[] m = null;

            // When only a region is set, its bounding box replaces the empty rectangle and is kept
            // in the field, so later calls on this instance reuse that box even if Region is
            // changed afterwards.
            if (region != null && rectangle.IsEmpty)
            {
                rectangle = Regions.GetBounds(image, region);
            }
            // The product below is only a first check that there is anything to scan; the real
            // pixel count is rebuilt inside the loops.
            Rectangle rect = Util.LoopRectangle(rectangle, image);

            int numberOfPixels = rect.Height * rect.Width;
            if (numberOfPixels > 0)
            {
                Rectangle fullImageRectangle = new Rectangle(0, 0, image.Width, image.Height);

                // The whole image is locked rather than just the rectangle, so a row starts at y *
                // Stride from Scan0 and the column offset is added by hand.
                BitmapData sourceData = image.LockBits(fullImageRectangle, ImageLockMode.ReadOnly, image.PixelFormat);
                byte* imagepter = (byte*)sourceData.Scan0.ToPointer();
                // From here the count only includes pixels that pass the region test, so the mean
                // is over region pixels and not over the whole bounding box.
                numberOfPixels = 0;

                // Only 24bpp RGB and 8bpp indexed are handled; any other format returns null.
                switch (image.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        long redSum = 0;
                        long greenSum = 0;
                        long blueSum = 0;
                        byte* x;
                        for (int y = rect.Top; y < rect.Bottom; y++)
                        {
                            // Rows are Stride bytes apart, which can be more than Width * 3
                            // because of row padding, so the row start must come from Stride.
                            x = imagepter + y * sourceData.Stride + rect.Left * 3;

                            for (int x2 = rect.Left; x2 < rect.Right; x2++)
                            {
                                // With a region, every pixel of the bounding box is tested with
                                // IsVisible; pixels outside it are skipped but the pointer still
                                // moves on.
                                if (region == null ||
                                    (region != null && region.IsVisible(x2, y)))
                                {
                                    // In memory a 24bpp pixel is stored blue, green, red, while
                                    // the result array is ordered red, green, blue.
                                    blueSum += x[0];
                                    x++;
                                    greenSum += x[0];
                                    x++;
                                    redSum += x[0];
                                    x++;
                                    numberOfPixels++;
                                }
                                else
                                {
                                    x += 3;
                                }
                            }
                        }
                        // If no pixel passed the region test, m stays null instead of dividing by
                        // zero.
                        if (numberOfPixels > 0)
                        {
                            m = new double[3];
                            // Example: a 2 by 1 area with red values 10 and 20 gives redSum 30,
                            // numberOfPixels 2 and a red mean of 15.
                            m[0] = (double)redSum / numberOfPixels;
                            m[1] = (double)greenSum / numberOfPixels;
                            m[2] = (double)blueSum / numberOfPixels;
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        long graySum = 0;

                        for (int y = rect.Top; y < rect.Bottom; y++)
                        {
                            x = imagepter + y * sourceData.Stride + rect.Left;

                            for (int x2 = rect.Left; x2 < rect.Right; x2++)
                            {
                                if (region == null ||
                                    (region != null && region.IsVisible(x2, y)))
                                {
                                    // For 8bpp indexed images the stored byte is the palette
                                    // index, and that index is what is summed.
                                    graySum += x[0];
                                    numberOfPixels++;
                                }
                                // The pointer moves one byte per pixel whether or not the pixel is
                                // counted, so it stays on column x2.
                                x++;
                            }
                        }
                        if (numberOfPixels > 0)
                        {
                            m = new double[1];
                            m[0] = (double)graySum / numberOfPixels;    
                        }
                        break;
                }
                image.UnlockBits(sourceData);
            }
            // Null when the rectangle is empty, when no pixel lies in the region, or when the
            // pixel format is not handled.
            return m;
        }
        /// <summary>
        /// For each channel, the minimum and maximum pixel values of the (restricted part of the)
        /// image: [0] holds the minima and [1] the maxima, in R, G, B order for 24-bit images.
        /// </summary>
        /// <returns>Null when no pixel is treated or the pixel format is not handled.</returns>
        public unsafe byte[][] Extrema()
        {
            if (region != null && rectangle.IsEmpty)
            {
                rectangle = Regions.GetBounds(image, region);
            }
            Rectangle rect = Util.LoopRectangle(rectangle, image);
            int channels = image.PixelFormat == PixelFormat.Format24bppRgb ? 3
                : (image.PixelFormat == PixelFormat.Format8bppIndexed ? 1 : 0);
            if (channels == 0 || rect.Width <= 0 || rect.Height <= 0)
            {
                return null;
            }
            byte[][] extrema = new byte[][] { new byte[channels], new byte[channels] };
            for (int c = 0; c < channels; c++)
            {
                extrema[0][c] = 255;
            }
            bool found = false;
            BitmapData sourceData = image.LockBits(new Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, image.PixelFormat);
            byte* imagepter = (byte*)sourceData.Scan0.ToPointer();
            for (int y = rect.Top; y < rect.Bottom; y++)
            {
                byte* x = imagepter + y * sourceData.Stride + rect.Left * channels;
                for (int x2 = rect.Left; x2 < rect.Right; x2++, x += channels)
                {
                    if (region != null && !region.IsVisible(x2, y))
                    {
                        continue;
                    }
                    found = true;
                    for (int c = 0; c < channels; c++)
                    {
                        // A 24bpp pixel is stored blue, green, red.
                        byte v = x[channels - 1 - c];
                        if (v < extrema[0][c])
                        {
                            extrema[0][c] = v;
                        }
                        if (v > extrema[1][c])
                        {
                            extrema[1][c] = v;
                        }
                    }
                }
            }
            image.UnlockBits(sourceData);
            return found ? extrema : null;
        }
        /// <summary>
        /// Calculates the variance.
        /// </summary>
        /// <param name="mean">The mean.</param>
        /// <returns></returns>
        public unsafe double[] Variance(double[] mean)
        {
            double[] variance = null;
            // Same region-to-bounding-box step as in Mean, which also persists the bounding box in
            // the field.
            if (region != null && rectangle.IsEmpty)
            {
                rectangle = Regions.GetBounds(image, region);
            }
            Rectangle rect = Util.LoopRectangle(rectangle, image);
            int numberOfPixels = rect.Height * rect.Width;
            if (numberOfPixels > 0)
            {
                Rectangle fullImageRectangle = new Rectangle(0, 0, image.Width, image.Height);

                BitmapData sourceData = image.LockBits(fullImageRectangle, ImageLockMode.ReadOnly, image.PixelFormat);
                byte* imagepter = (byte*)sourceData.Scan0.ToPointer();
                // The count is rebuilt from the pixels that pass the region test, matching the
                // count used by Mean.
                numberOfPixels = 0;

                switch (image.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        variance = new double[3];
                        byte* x;
                        for (int y = rect.Top; y < rect.Bottom; y++)
                        {
                            x = imagepter + y * sourceData.Stride + rect.Left * 3;

                            for (int x2 = rect.Left; x2 < rect.Right; x2++)
                            {
                                if (region == null || (region != null && region.IsVisible(x2, y)))
                                {
                                    // Memory order is blue, green, red, so byte 0 goes to index 2
                                    // and byte 2 to index 0, keeping red first in the result.
                                    variance[2] += Math.Pow((mean[2] - x[0]), 2);
                                    x++;
                                    variance[1] += Math.Pow((mean[1] - x[0]), 2);
                                    x++;
                                    variance[0] += Math.Pow((mean[0] - x[0]), 2);
                                    x++;
                                    numberOfPixels++;
                                }
                                else
                                {
                                    x += 3;
                                }
                            }
                        }
                        // Population variance: the squared deviations are divided by N, not N - 1.
                        // Example: grey values 2 and 4 with mean 3 give (1 + 1) / 2 = 1.
                        if (numberOfPixels > 0)
                        {
                            variance[0] /= numberOfPixels;
                            variance[1] /= numberOfPixels;
                            variance[2] /= numberOfPixels;
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        // Unlike Mean, the array is created before scanning, so a region with no
                        // visible pixels returns zeros rather than null.
                        variance = new double[1];

                        for (int y = rect.Top; y < rect.Bottom; y++)
                        {
                            x = imagepter + y * sourceData.Stride + rect.Left;

                            for (int x2 = rect.Left; x2 < rect.Right; x2++)
                            {
                                if (region == null || (region != null && region.IsVisible(x2, y)))
                                {
                                    variance[0] += Math.Pow((mean[0] - x[0]), 2);
                                    numberOfPixels++;
                                }
                                x++;
                            }
                        }
                        if (numberOfPixels > 0)
                        {
                            variance[0] /= numberOfPixels;
                        }
                        break;
                }
                image.UnlockBits(sourceData);
            }
            return variance;
        }
        /// <summary>
        /// Calculates a Histogram.
        /// </summary>
        /// <returns>Returns an array of arrays. Each element of these arrays are the histogram values: the array contains 256 elements.</returns>
        public unsafe int[][] Histogram()
        {
            int[][] histogram = null;

            // A region with no rectangle is reduced to its bounding box, which is kept in the
            // field as in Mean.
            if (region != null && rectangle.IsEmpty)
            {
                rectangle = Regions.GetBounds(image, region);
            }
            Rectangle fullImageRectangle = new Rectangle(0, 0, image.Width, image.Height);
            // An empty rectangle means the whole image; as in Mean, the rectangle is clipped to
            // the image.
            Rectangle rect = Util.LoopRectangle(rectangle, image);

            BitmapData sourceData = image.LockBits(fullImageRectangle, ImageLockMode.ReadOnly, image.PixelFormat);
            byte* imagepter = (byte*)sourceData.Scan0.ToPointer();
            switch (image.PixelFormat)
            {
                case PixelFormat.Format24bppRgb:
                    // 256 bins per channel, one per possible byte value, so a byte can index a bin
                    // directly. Result order is red, green, blue.
                    histogram = new int[3][] { new int[256], new int[256], new int[256] };
                    byte* x;
                    for (int y = rect.Top; y < rect.Bottom; y++)
                    {
                        x = imagepter + y * sourceData.Stride + rect.Left * 3;

                        for (int x2 = rect.Left; x2 < rect.Right; x2++)
                        {
                            if (region == null ||
                                (region != null && region.IsVisible(x2, y)))
                            {
                                // Byte 0 of a 24bpp pixel is blue, so it is counted in
                                // histogram[2].
                                histogram[2][x[0]]++;
                                x++;
                                histogram[1][x[0]]++;
                                x++;
                                histogram[0][x[0]]++;
                                x++;
                            }
                            else
                            {
                                x += 3;
                            }
                        }
                    }
                    break;
                case PixelFormat.Format8bppIndexed:
                    histogram = new int[1][] { new int[256] };
                    for (int y = rect.Top; y < rect.Bottom; y++)
                    {
                        x = imagepter + y * sourceData.Stride + rect.Left;

                        for (int x2 = rect.Left; x2 < rect.Right; x2++)
                        {
                            if (region == null ||
                                (region != null && region.IsVisible(x2, y)))
                            {
                                // For 8bpp indexed images the bins count palette indices.
                                histogram[0][x[0]]++;
                            }
                            x++;
                        }
                    }
                    break;
            }
            image.UnlockBits(sourceData);
            return histogram;
        }
        /// <summary>
        /// For each channel, a vector of the pixel values of the image along trajectories defined by an array of arrays.
        /// </summary>
        /// <param name="pts">An array of points</param>
        /// <returns>An array of arrays. Each array represents a padded chord starting at the first point of pt1 and ending at the last point of pt2. For intermediate
        /// points padded chords starting and ending at pt1, pt2 are concatenated.</returns>
        /// <remarks>Uses an application of the algorithm mentioned in this <a
        /// href="http://en.wikipedia.org/w/index.php?title=Line_drawing_algorithm&oldid=332066200">Wiki-article</a></remarks>
        public int[][] Profile(PointF[] pts)
        {
            int count = 0;
            // One chord per consecutive pair of points; the total length is summed first so each
            // channel array is allocated once.
            int[][][] chord = new int[pts.Length - 1][][];
            for (int i = 0; i < pts.Length - 1; i++)
            {
                // Points are rounded to whole pixels before sampling.
                chord[i] = this.Profile(Point.Round(pts[i]), Point.Round(pts[i + 1]));
                count += chord[i][0].Length;
            }
            // One array per channel: three for 24-bit images, one for 8-bit images.
            int[][] prof = new int[image.PixelFormat == PixelFormat.Format8bppIndexed ? 1 : 3][];
            for (int j = 0; j < prof.Length; j++)
            {
                prof[j] = new int[count];
            }
            int i0 = 0;
            for (int i = 0; i < pts.Length - 1; i++)
            {
                for (int j = 0; j < prof.Length; j++)
                {
                    Array.Copy(chord[i][j], 0, prof[j], i0, chord[i][j].Length);
                }
                // i0 is where the next chord starts in the joined arrays. Example: chords of
                // length 4 and 3 fill positions 0 to 3 and 4 to 6.
                i0 += chord[i][0].Length;
            }
            return prof;
        }
        /// <summary>
        /// For each of the channels, determine a vector of the pixel values along a line between two points.
        /// </summary>
        /// <param name="pt1">The pt1.</param>
        /// <param name="pt2">The point2.</param>
        /// <returns>An array of points, each of length equal to the maximum of the difference of the coordinates of pt1 and pt2.</returns>
        public unsafe int[][] Profile(Point pt1, Point pt2)
        {
            // This local rectangle is the full image and hides the Rectangle field, so profiles
            // ignore any rectangle or region set on the instance.
            Rectangle rectangle = new Rectangle(0, 0, image.Width, image.Height);
            byte* pter;
            BitmapData data = image.LockBits(rectangle, ImageLockMode.ReadOnly, image.PixelFormat);
            pter = (byte*)data.Scan0.ToPointer();
            int[][] profiles;

            double dx = pt2.X - pt1.X;
            double dy = pt2.Y - pt1.Y;
            // The number of samples is the larger of the x and y distances, giving about one
            // sample per pixel along the main axis. Example: from (0,0) to (4,2) gives 4 steps.
            int steps = (int)Math.Round(Math.Max(Math.Abs(dx), Math.Abs(dy)));

            // When both points are equal steps is 0; the division then gives NaN, but the arrays
            // have length 0 and the loop never runs, so empty profiles are returned.
            dx = dx / steps;
            dy = dy / steps;
            int x, y, j;
            switch (image.PixelFormat)
            {
                case PixelFormat.Format24bppRgb:
                    profiles = new int[][] { new int[steps], new int[steps], new int[steps] };
                    int[] red = profiles[0];
                    int[] green = profiles[1];
                    int[] blue = profiles[2];
                    int[] rgb = new int[3];
                    // j runs to steps - 1, so pt2 itself is not sampled. Example: (0,0) to (4,2)
                    // samples (0,0), (1,1), (2,1), (3,2), where 0.5 rounds to the even value 0 and
                    // 1.5 to 2.
                    for (j = 0; j < steps; j++)
                    {
                        x = (int)Math.Round(pt1.X + j * dx);
                        y = (int)Math.Round(pt1.Y + j * dy);
                        // rgb is filled by Image24.GetPixel and copied into the three channel
                        // arrays.
                        Image24.GetPixel(pter, data.Stride, x, y, rgb);
                        blue[j] = rgb[2];
                        green[j] = rgb[1];
                        red[j] = rgb[0];
                    }
                    break;
                case PixelFormat.Format8bppIndexed:
                    profiles = new int[][] { new int[steps] };
                    int[] gray = profiles[0];
                    for (j = 0; j < steps; j++)
                    {
                        x = (int)Math.Round(pt1.X + j * dx);
                        y = (int)Math.Round(pt1.Y + j * dy);
                        gray[j] = Image8.GetPixel(pter, data.Stride, x, y);
                    }
                    break;
                default:
                    // Formats other than 24bpp RGB and 8bpp indexed give null.
                    profiles = null;
                    break;
            }
            // Unlocked on every path through the switch, since the switch never throws for an
            // unhandled format.
            image.UnlockBits(data);
            return profiles;
        }
        /// <summary>
        /// For each of the channels, gets the vector of the pixel values of the image along the line y.
        /// </summary>
        /// <param name="y">The y coordinate.</param>
        /// <returns>An array of arrays.</returns>
        public int[][] ProfileX(int y)
        {
            // The line runs from column 0 to Width - 1, giving Width - 1 samples because the end
            // point is left out.
            return this.Profile(new Point(0, y), new Point(image.Width - 1, y));
        }
        /// <summary>
        /// For each of the channels, gets the vector of the pixel values of the image along the line x.
        /// </summary>
        /// <param name="x">The x coordinate.</param>
        /// <returns>An array of arrays.</returns>
        public int[][] ProfileY(int x)
        {
            // The line runs from row 0 to Height - 1, giving Height - 1 samples because the end
            // point is left out.
            return this.Profile(new Point(x, 0), new Point(x, image.Height - 1));
        }
        #endregion
    }
}
