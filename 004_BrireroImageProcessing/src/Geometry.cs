/*
 * Crops and resizes bitmaps by reading and writing pixel memory directly through locked
 * BitmapData. Both nested operations offer three Apply levels. Apply(Bitmap) creates a destination
 * sized from the operation's settings and sets its resolution. Apply(Bitmap, Bitmap) checks the
 * destination size, locks both bitmaps and unlocks them in a finally block. Apply(BitmapData,
 * BitmapData) does the unsafe pointer work. Crop copies row spans starting at a byte offset and
 * clips its stored rectangle to the source on each call, while Resize samples 8 bit indexed or 24
 * bit sources with bilinear, cubic B-spline or nearest neighbour weights.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

namespace Brirero.ImageProcessing
{
    /// <summary>
    /// Holds the nested operations only; it has no members of its own.
    /// </summary>
    public class Geometry
    {
        /// <summary>
        /// Copies a rectangular region of a bitmap into a new or given bitmap of the same pixel
        /// format. The stored rectangle is clipped, and for 1 bit images aligned, on each Apply
        /// call, so it can shrink after use.
        /// </summary>
        public class Crop : IUnaryChainableOperation
        {
            /// <summary>
            /// Rectangle in source pixel coordinates. AdjustRectangle overwrites it in place, so
            /// after any Apply the Rectangle property returns the clipped value.
            /// </summary>
            private Rectangle rectangle;

            /// <summary>
            /// Leaves the rectangle all zero until the Rectangle property is set.
            /// </summary>
            public Crop()
            {
            }

            public Crop(Rectangle rect)
            {
                this.rectangle = rect;
            }

            /// <summary>
            /// Setting it replaces any clipped value; the next Apply clips the new value again.
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { rectangle = value; }
            }

            /// <summary>
            /// Clipping and alignment give the same result when run twice with the same size, which
            /// is why every Apply level can call it. Rectangle.Intersect returns an empty rectangle
            /// when there is no overlap, so the size becomes 0 by 0. Area cut off by an earlier,
            /// smaller source is not restored by a later, larger one.
            /// </summary>
            private void AdjustRectangle(Size sourceSize, PixelFormat format)
            {
                // normalize rectangle: avoid going out of bounds
                this.rectangle = Rectangle.Intersect(this.rectangle, new Rectangle(new Point(0, 0), sourceSize));

                // PixelFormat 1bppIndexed: adjust start and size to always stay on byte boundaries
                if (format == PixelFormat.Format1bppIndexed)
                {
                    // For 1 bit per pixel images, X and Width are rounded down to a multiple of 8
                    // so rows can be copied as whole bytes. For example, X = 13 becomes 8 and
                    // Width = 21 becomes 16. Rows are addressed by stride, so Y and Height stay.
                    if ((rectangle.X) % 8 > 0)
                    {
                        rectangle.X = (rectangle.X / 8) * 8;
                    }
                    if ((rectangle.Width) % 8 > 0)
                    {
                        // A width below 8 becomes 0.
                        rectangle.Width = (rectangle.Width / 8) * 8;
                    }
                }
            }

            /// <summary>
            /// Clips first, so the new bitmap gets the final size. The nested Apply then clips
            /// again with no change, and its size check passes. Resolution is copied only when both
            /// values are positive; otherwise the new bitmap keeps its default.
            /// </summary>
            public Bitmap Apply(Bitmap source)
            {
                AdjustRectangle(source.Size, source.PixelFormat);
                Bitmap dest = new Bitmap(rectangle.Width, rectangle.Height, source.PixelFormat);
                if (source.HorizontalResolution > 0 && source.VerticalResolution > 0)
                    dest.SetResolution(source.HorizontalResolution, source.VerticalResolution);
                Image.CopyColorMap(source, dest);
                Apply(source, dest);
                return dest;
            }

            /// <summary>
            /// The caller supplies the destination. Its size must equal the rectangle after
            /// clipping: a 100x100 source with rectangle (90, 90, 30, 30) clips to 10x10, so the
            /// destination must be 10x10.
            /// </summary>
            public void Apply(Bitmap source, Bitmap destination)
            {
                AdjustRectangle(source.Size, source.PixelFormat);
                if (destination.Width != rectangle.Width || destination.Height != rectangle.Height)
                {
                    throw new ArgumentException("Destination image dimension is incompatible with crop rectangle");
                }

                // The whole images are locked, not only the cropped area; the pointer arithmetic
                // in the BitmapData overload selects the region. Each lock uses the bitmap's own
                // format, so no conversion takes place.
                Rectangle r1 = new Rectangle(0, 0, source.Width, source.Height);
                Rectangle r2 = new Rectangle(0, 0, destination.Width, destination.Height);
                BitmapData sd = source.LockBits(r1, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData dd = destination.LockBits(r2, ImageLockMode.ReadWrite, destination.PixelFormat);

                // The finally block unlocks both bitmaps even when the copy throws, for example on
                // a 4 bit source.
                try
                {
                    Apply(sd, dd);
                }
                finally
                {
                    source.UnlockBits(sd);
                    destination.UnlockBits(dd);
                }

            }

            /// <summary>
            /// Works on already locked data and clips to the source data size. It does not check
            /// the destination, so callers at this level must provide at least the clipped
            /// rectangle's rows and row bytes.
            /// </summary>
            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {

                AdjustRectangle(new Size(sourceData.Width, sourceData.Height), sourceData.PixelFormat);

                // The strides are kept separately because source and destination rows can have
                // different padding; each loop advances each pointer by its own stride.
                int srcStride = sourceData.Stride;
                int destStride = destinationData.Stride;

                // the source and destination pointers
                byte* sp, dp;

                int len, x;
                sp = (byte*)(sourceData.Scan0.ToPointer());
                dp = (byte*)(destinationData.Scan0.ToPointer());

                // Dispatches on the source format only; the destination is expected to share it.
                switch (sourceData.PixelFormat)
                {

                    case PixelFormat.Format8bppIndexed:

                        // One byte per pixel, so Left is a byte offset. With Top = 5, Left = 20
                        // and stride 104, copying starts 540 bytes after Scan0.
                        sp += rectangle.Top * srcStride + rectangle.Left;

                        // x counts source rows from Top to Bottom - 1, so exactly Height rows are
                        // copied, and the destination starts at its first row.
                        for (x = rectangle.Top; x < rectangle.Bottom; x += 1)
                        {

                            Util.CopyMemory(dp, sp, rectangle.Width);

                            sp += srcStride;
                            dp += destStride;
                        }
                        break;

                    case PixelFormat.Format24bppRgb:
                    default:

                        // Three bytes per pixel, so the row offset is Left * 3. For example, Left
                        // = 10 skips 30 bytes. Other formats of whole bytes per pixel (16, 32, 48
                        // and 64 bit) are copied the same way; 4 bit indexed images are refused.
                        int bytes = System.Drawing.Image.GetPixelFormatSize(sourceData.PixelFormat) / 8;
                        if (bytes == 0)
                            throw new ArgumentException("This filter does not support " + sourceData.PixelFormat.ToString());
                        // With Top = 2 and a stride of 60 at 24 bit, Left = 10 starts the copy 2 *
                        // 60 + 30 = 150 bytes after Scan0.
                        sp += rectangle.Top * srcStride + rectangle.Left * bytes;

                        // len is the byte width of one copied row; for example Width 40 at 4 bytes
                        // per pixel gives 160.
                        len = rectangle.Width * bytes;
                        for (x = rectangle.Top; x < rectangle.Bottom; x += 1)
                        {
                            Util.CopyMemory(dp, sp, len);
                            sp += srcStride;
                            dp += destStride;
                        }
                        break;

                    // The position of a case label in a switch does not matter, so 1 bit data
                    // comes here and not to default.
                    case PixelFormat.Format1bppIndexed:

                        // After AdjustRectangle, X and Width are multiples of 8, so Left / 8 and
                        // Width / 8 are exact byte counts. Left 16 and Width 24 start 2 bytes into
                        // the row and take 3 bytes.
                        sp += rectangle.Top * srcStride + rectangle.Left / 8;

                        len = rectangle.Width / 8;
                        for (x = rectangle.Top; x < rectangle.Bottom; x += 1)
                        {
                            Util.CopyMemory(dp, sp, len);
                            sp += srcStride;
                            dp += destStride;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Scales a bitmap to a fixed Size with the selected interpolation. Only 8 bit indexed and
        /// 24 bit RGB data are accepted. The source size comes from the source data and the target
        /// size from the destination data.
        /// </summary>
        public class Resize : IUnaryChainableOperation
        {
            /// <summary>
            /// Stays 0 by 0 until set through the constructor or the Size property.
            /// </summary>
            private Size size;
            /// <summary>
            /// Defaults to HighQualityBicubic, which takes the cubic B-spline branch.
            /// </summary>
            private InterpolationMode mode = InterpolationMode.HighQualityBicubic;

            public Resize()
            {
            }

            public Resize(Size size)
            {
                this.size = size;
            }

            public Size Size
            {
                get { return size; }
                set { size = value; }
            }

            public InterpolationMode Mode
            {
                get { return mode; }
                set { mode = value; }
            }

            /// <summary>
            /// Evaluates the cubic B-spline at x as a sum of truncated cubes. The result is zero
            /// for |x| &gt;= 2 and is symmetric, and the four weights at integer offsets sum to 1.
            /// At x = 0 the weights at -1, 0, 1 and 2 are 1/6, 4/6, 1/6 and 0, so a sample exactly
            /// on a pixel still blends it with its neighbours.
            /// </summary>
            static private double BiCubicKernel(double x)
            {
                if (x > 2.0)
                    return 0.0;

                double r, s, t, u;
                double x_1 = x - 1.0;
                double x1 = x + 1.0;
                double x2 = x + 2.0;
                // Each cube is zeroed when its base is not positive, which produces every piece of
                // the curve without a branch per interval, including 0 for x below -2.
                t = (x2 <= 0.0) ? 0.0 : x2 * x2 * x2;
                s = (x1 <= 0.0) ? 0.0 : x1 * x1 * x1;
                r = (x <= 0.0) ? 0.0 : x * x * x;
                u = (x_1 <= 0.0) ? 0.0 : x_1 * x_1 * x_1;
                return (1.0f / 6.0f) * (t - (4.0 * s) + (6.0 * r) - (4.0 * u));
            }

            public Bitmap Apply(Bitmap source)
            {
                // The pixel format is kept, so an unsupported format fails only in the BitmapData
                // overload, after this bitmap has been created.
                Bitmap dest = new Bitmap(size.Width, size.Height, source.PixelFormat);
                // Resolution is scaled by the size ratio so the physical print size stays the
                // same. For example, 96 dpi at 200 px resized to 100 px becomes 48 dpi. Under Mono
                // a new bitmap has 0 dpi, which SetResolution refuses, so it is left as it is.
                if (source.HorizontalResolution > 0 && source.VerticalResolution > 0)
                    dest.SetResolution((source.HorizontalResolution * size.Width) / source.Width, (source.VerticalResolution * size.Height) / source.Height);
                Image.CopyColorMap(source, dest);
                Apply(source, dest);
                return dest;
            }

            /// <summary>
            /// The destination must be exactly Size. The source may have any size; the scale ratios
            /// come from the two sizes.
            /// </summary>
            public void Apply(Bitmap source, Bitmap destination)
            {
                if (destination.Width != size.Width || destination.Height != size.Height)
                {
                    throw new ArgumentException("Destination image dimension is incompatible with crop rectangle");
                }

                Rectangle r1 = new Rectangle(0, 0, source.Width, source.Height);
                Rectangle r2 = new Rectangle(0, 0, size.Width, size.Height);
                BitmapData sd = source.LockBits(r1, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData dd = destination.LockBits(r2, ImageLockMode.ReadWrite, destination.PixelFormat);

                try
                {
                    Apply(sd, dd);
                }
                finally
                {
                    source.UnlockBits(sd);
                    destination.UnlockBits(dd);
                }

            }

            /// <summary>
            /// Maps each destination pixel back into the source with ratioX = source width /
            /// destination width, and ratioY likewise; shrinking 200 columns to 50 gives ratioX =
            /// 4. Each pixel writes pixelSize bytes.
            /// </summary>
            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                if (sourceData.PixelFormat != PixelFormat.Format24bppRgb && sourceData.PixelFormat != PixelFormat.Format8bppIndexed)
                {
                    throw new ArgumentException("This method only supports 8 or 24 bit / pixel images");
                }
                int w0 = sourceData.Width;
                int h0 = sourceData.Height;

                int pixelSize = sourceData.PixelFormat == PixelFormat.Format8bppIndexed ? 1 : 3;
                int srcStride = sourceData.Stride;
                // destOffset is the destination padding after the last pixel of a row, skipped
                // once per row. At 24 bit, width 10 and stride 32 it is 32 - 30 = 2.
                int destOffset = destinationData.Stride - pixelSize * destinationData.Width;
                double ratioX = (double)w0 / destinationData.Width;
                double ratioY = (double)h0 / destinationData.Height;

                // the source and destination pointers
                byte* sp, dp;
                sp = (byte*)(sourceData.Scan0.ToPointer());
                dp = (byte*)(destinationData.Scan0.ToPointer());

                switch (mode)
                {
                    case InterpolationMode.Bilinear:
                    case InterpolationMode.HighQualityBilinear:
                        {
                            // w0m1 holds h0 - 1, the last source row, and h0m1 holds w0 - 1, the
                            // last source column; they keep the second sample row and column at
                            // the edge.
                            int w0m1 = h0 - 1;
                            int h0m1 = w0 - 1;
                            double fy1, fx1;
                            double fy, fx;
                            int y0, y1, x0, x1;
                            byte l0, l1;
                            int x, y;
                            byte* slp0, slp1;
                            byte* prow0, prow1, prow, prowx1;
                            int i;

                            for (y = 0; y < destinationData.Height; y++)
                            {

                                // There is no half-pixel shift here, so destination row y maps to
                                // source row y * ratioY. Scaling 10 rows up to 20 gives ratioY
                                // 0.5. Row y = 19 maps to 9.5, and because 9 is the last row, y1
                                // is also 9.
                                fy = y * ratioY;
                                y0 = (int)fy;
                                y1 = (y0 != w0m1 ? y0 + 1 : y0);
                                fy = fy - y0;
                                fy1 = 1 - fy;

                                prow0 = sp + y0 * srcStride;
                                prow1 = sp + y1 * srcStride;

                                for (x = 0; x < destinationData.Width; x++)
                                {

                                    fx = x * ratioX;
                                    x0 = (int)fx;
                                    x1 = (x0 != h0m1 ? x0 + 1 : x0);
                                    fx = fx - x0;
                                    fx1 = 1 - fx;

                                    // slp0 and slp1 are the left and right samples on row y0, and
                                    // prow and prowx1 the same columns on row y1; all four step
                                    // one byte per channel.
                                    slp0 = prow0 + x0 * pixelSize;
                                    slp1 = prow0 + x1 * pixelSize;

                                    prow = prow1 + x0 * pixelSize;
                                    prowx1 = prow1 + x1 * pixelSize;
                                    for (i = 0; i < pixelSize; i++)
                                    {
                                        // Blends horizontally on both rows, then vertically. Each
                                        // byte cast truncates, so results round down twice; 10 and
                                        // 21 at fx = 0.5 give 15, not 16.
                                        l0 = (byte)(fx1 * (*slp0) + fx * (*slp1));
                                        l1 = (byte)(fx1 * (*prow) + fx * (*prowx1));
                                        *dp = (byte)(fy1 * l0 + fy * l1);
                                        dp++; slp0++; slp1++; prow++; prowx1++;
                                    }
                                }
                                dp += destOffset;
                            }
                        }
                        break;

                    case InterpolationMode.Bicubic:
                    case InterpolationMode.HighQualityBicubic:

                        // Last valid row and column. Every tap is clamped to them, so edge pixels
                        // are repeated outside the image.
                        int h0m1_ = h0 - 1;
                        int w0m1_ = w0 - 1;

                        if (sourceData.PixelFormat == PixelFormat.Format8bppIndexed)
                        {
                            for (int j = 0; j < destinationData.Height; j++)
                            {
                                // The 0.5 shifts align pixel centres. Floor keeps dy in 0..1,
                                // also for values from -0.5 to 0.
                                double oldy = ((j + 0.5) * ratioY) - 0.5;
                                // Shrinking at ratio 4, j = 0 gives oldy = 1.5, iy = 1 and dy =
                                // 0.5. Enlarging at ratio 0.5, j = 0 gives oldy = -0.25, iy = -1
                                // and dy = 0.75.
                                int iy = (int)Math.Floor(oldy);
                                double dy = oldy - iy;

                                for (int i = 0; i < destinationData.Width; ++i)
                                {
                                    double oldx = ((i + 0.5) * ratioX) - 0.5;
                                    int ix = (int)Math.Floor(oldx);
                                    double dx = oldx - ix;
                                    double t = 0;

                                    // Taps m and n run from -1 to 2 around (iy, ix), a 4x4
                                    // neighbourhood. The row weight k0 is computed once per row
                                    // and multiplied by each column weight.
                                    for (int m = -1; m < 3; m++)
                                    {
                                        double k0 = BiCubicKernel(dy - m);
                                        int y = iy + m;

                                        // adjust range to bounds
                                        if (y < 0)
                                        {
                                            y = 0;
                                        }
                                        if (y > h0m1_)
                                        {
                                            y = h0m1_;
                                        }

                                        for (int n = -1; n < 3; n++)
                                        {
                                            // dy - m and n - dx are mirrored forms of the offset;
                                            // since the kernel is symmetric, both give the same
                                            // weight.
                                            double k = k0 * BiCubicKernel(n - dx);
                                            int x = ix + n;

                                            // adjust range to bounds
                                            if (x < 0)
                                            {
                                                x = 0;
                                            }
                                            if (x > w0m1_)
                                            {
                                                x = w0m1_;
                                            }

                                            // The 16 weights are non-negative and sum to 1, so t
                                            // stays within 0..255, and the byte cast drops the
                                            // fraction.
                                            t += k * (*(sp + (y * srcStride) + x));
                                        }
                                    }

                                    (*dp) = (byte)t;
                                    dp++;
                                }

                                dp += destOffset;
                            }
                        }
                        else
                        {
                            for (int j = 0; j < destinationData.Height; j++)
                            {
                                double oldy = ((j + 0.5) * ratioY) - 0.5;
                                int iy = (int)Math.Floor(oldy);
                                double dy = oldy - iy;

                                for (int i = 0; i < destinationData.Width; ++i)
                                {

                                    double oldx = ((i + 0.5) * ratioX) - 0.5;
                                    int ix = (int)Math.Floor(oldx);
                                    double dx = oldx - ix;
                                    double t0 = 0.0F;
                                    double t1 = 0.0F;
                                    double t2 = 0.0F;

                                    for (int m = -1; m < 3; m++)
                                    {
                                        double k0 = BiCubicKernel(dy - m);
                                        int y = iy + m;

                                        // adjust range to bounds
                                        if (y < 0)
                                        {
                                            y = 0;
                                        }
                                        if (y > h0m1_)
                                        {
                                            y = h0m1_;
                                        }

                                        for (int n = -1; n < 3; n++)
                                        {
                                            double k = k0 * BiCubicKernel(n - dx);
                                            int x = ix + n;

                                            // adjust range to bounds
                                            if (x < 0)
                                            {
                                                x = 0;
                                            }
                                            if (x > w0m1_)
                                            {
                                                x = w0m1_;
                                            }

                                            // Bytes are in blue, green, red order; t0, t1 and t2
                                            // follow the memory offsets 0, 1 and 2, and all three
                                            // use the same weights.
                                            byte* tp = (sp + (y * srcStride) + (x * 3));
                                            t2 += k * (*(tp + 2));
                                            t1 += k * (*(tp + 1));
                                            t0 += k * (*(tp));
                                        }
                                    }

                                    *(dp + 2) = (byte)t2;
                                    *(dp + 1) = (byte)t1;
                                    *(dp) = (byte)t0;
                                    dp += 3;
                                }

                                dp += destOffset;
                            }
                        }
                        break;
                    case InterpolationMode.NearestNeighbor:
                        // Truncation picks source row floor(y * ratioY), which stays below the
                        // source height because y is below the destination height. Halving 200
                        // columns to 100 gives ratioX = 2, so destination column 3 copies source
                        // column 6.
                        for (int y = 0; y < destinationData.Height; y++)
                        {
                            int ey = (int)(y * ratioY);

                            for (int x = 0; x < destinationData.Width; x++)
                            {
                                int ex = (int)(x * ratioX);

                                byte* tp = (sp + ey * srcStride + ex * pixelSize);

                                for (int i = 0; i < pixelSize; i++)
                                {
                                    *dp = *tp;
                                    dp++;
                                    tp++;
                                }
                            }
                            dp += destOffset;
                        }
                        break;
                    // Other modes, such as Default, Low and High, write nothing, so the
                    // destination keeps its previous content.
                    default:
                        break;
                }
            }
        }
    }
}
