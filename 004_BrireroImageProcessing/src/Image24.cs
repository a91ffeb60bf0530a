/*
 * Pixel helpers and colour operations for 24 bit RGB images, working on BitmapData memory.
 * SetPixel and GetPixel translate between an R, G, B int array and the blue, green, red byte order
 * of a 24bpp pixel at Scan0 + y * Stride + x * 3. Fill and the neighbourhood functions build on
 * these helpers. Most nested classes share one pattern: Apply(Bitmap) creates the output bitmap
 * and its palette, Apply(Bitmap, Bitmap) locks with a rectangle taken from a source, and the
 * BitmapData overload walks the rows. Extract and Merge move a channel to or from an 8 bit plane,
 * Chroma fixes CIELab lightness, and Luminance and Lightness produce 8 bit gray images.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
    public partial class Image24
    {
        /// <summary>
        /// Sets every pixel to one colour given in R, G, B order. Each row restarts at Scan0 + y *
        /// Stride, so row padding is never written. The lock is WriteOnly because the old pixel
        /// values are not needed.
        /// </summary>
        public static unsafe void Fill(Bitmap oBitmap, int[] gammaRGB)
        {
            if (oBitmap.PixelFormat != PixelFormat.Format24bppRgb)
            {
                throw new ArgumentException("This method only works for 24-bit");
            }
            Rectangle oRectangle = new Rectangle(0, 0, oBitmap.Width, oBitmap.Height);
            BitmapData oBitmapData = oBitmap.LockBits(oRectangle, ImageLockMode.WriteOnly, oBitmap.PixelFormat);

            // Extract the source pointers.
            byte* ptr = (byte*)oBitmapData.Scan0.ToPointer();
            byte* pPixel;

            for (int y = 0; y < oBitmapData.Height; y++)
            {

                pPixel = ptr + (y * oBitmapData.Stride);
                for (int x = 0; x < oBitmapData.Width; x++)
                {

                    SetPixel(pPixel, gammaRGB);
                    pPixel += 3;
                }
            }

            oBitmap.UnlockBits(oBitmapData);
        }

        /// <param name="iRGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void SetPixel(byte* pixel, int[] iRGB)
        {
            *(pixel) = Image.ToByte(iRGB[2]);
            *(pixel + 1) = Image.ToByte(iRGB[1]);
            *(pixel + 2) = Image.ToByte(iRGB[0]);
        }

        /// <param name="iRGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void SetPixel(byte* pixel0, int stride, int x, int y, int[] iRGB)
        {
            // Byte address of (x, y): with stride 300, x = 4 and y = 2 it is 2 * 300 + 12 = 612. x
            // and y must lie inside the image.
            SetPixel(pixel0 + y * stride + x * 3, iRGB);
        }

        /// <param name="iRGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void GetPixel(byte* pixel, int[] iRGB)
        {
            // Memory order is blue, green, red, so byte 0 fills iRGB[2] and byte 2 fills iRGB[0];
            // SetPixel applies the reverse mapping.
            iRGB[2] = *(pixel);
            iRGB[1] = *(pixel + 1);
            iRGB[0] = *(pixel + 2);
        }

        /// <param name="iRGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void GetPixel(byte* pixel0, int stride, int x, int y, int[] iRGB)
        {
            GetPixel(pixel0 + y * stride + x * 3, iRGB);
        }

        /// <summary>
        /// Finds the row from Stride, so any row padding is handled; the data must be 24 bit.
        /// </summary>
        public static unsafe void GetPixel(BitmapData bitmapData, int x, int y, int[] iRGB)
        {
            byte* row = (byte*)bitmapData.Scan0.ToPointer() + (y * bitmapData.Stride);
            GetPixel(row + x * 3, iRGB);
        }


        /// <summary>
        /// Uses Bitmap.GetPixel, so it needs no lock and reads any format the library supports, at
        /// the cost of one call per pixel. It fills the array in the same R, G, B order as the
        /// pointer versions.
        /// </summary>
        public static void GetPixel(Bitmap oBitmap, int x, int y, int[] iRGB)
        {
            Color oPixel = oBitmap.GetPixel(x, y);
            iRGB[2] = oPixel.B;
            iRGB[1] = oPixel.G;
            iRGB[0] = oPixel.R;
        }


        /// <param name="RGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void NeighbourhoodMaximum(byte* pixel0, int stride, int x, int y, Point[] se, int width, int height, int[] RGB)
        {
            // Each channel starts at Int32.MinValue, so the first in-bounds sample replaces it. If
            // se is empty or every offset lands outside width x height, the result stays at
            // Int32.MinValue. Channels are maximised separately, so the result can combine values
            // from different pixels.
            RGB[0] = Int32.MinValue;
            RGB[1] = Int32.MinValue;
            RGB[2] = Int32.MinValue;

            int[] gRGB = new int[3];
            foreach (Point pnt in se)
            {
                // Offsets in se are relative to (x, y). Points off the image are skipped, not
                // clamped; at x = 0, the offset (-1, 0) is skipped.
                int xx = x + pnt.X;
                if (xx < 0 || xx >= width)
                {
                    continue;
                }
                int yy = y + pnt.Y;
                if (yy < 0 || yy >= height)
                {
                    continue;
                }

                GetPixel(pixel0, stride, xx, yy, gRGB);
                if (gRGB[0] > RGB[0])
                {
                    RGB[0] = gRGB[0];
                }
                if (gRGB[1] > RGB[1])
                {
                    RGB[1] = gRGB[1];
                }
                if (gRGB[2] > RGB[2])
                {
                    RGB[2] = gRGB[2];
                }
            }
        }

        /// <param name="RGB">An 3-element array with the gammes RGB-values (R, G, B)</param>
        public static unsafe void NeighbourhoodMinimum(byte* pixel0, int stride, int x, int y, Point[] se, int width, int height, int[] RGB)
        {
            // Starts at Int32.MaxValue. Skipping and the empty result follow the maximum's rules,
            // with each channel minimised separately.
            RGB[0] = Int32.MaxValue;
            RGB[1] = Int32.MaxValue;
            RGB[2] = Int32.MaxValue;

            int[] gRGB = new int[3];
            foreach (Point pnt in se)
            {
                int xx = x + pnt.X;
                if (xx < 0 || xx >= width)
                {
                    continue;
                }
                int yy = y + pnt.Y;
                if (yy < 0 || yy >= height)
                {
                    continue;
                }

                GetPixel(pixel0, stride, xx, yy, gRGB);
                if (gRGB[0] < RGB[0])
                {
                    RGB[0] = gRGB[0];
                }
                if (gRGB[1] < RGB[1])
                {
                    RGB[1] = gRGB[1];
                }
                if (gRGB[2] < RGB[2])
                {
                    RGB[2] = gRGB[2];
                }
            }
        }


        /// <summary>
        /// Copies one colour channel of a 24 bit image into an 8 bit indexed gray image. Color is
        /// expected to be 0 for red, 1 for green or 2 for blue.
        /// </summary>
        public class Extract : IUnaryOperation, IUnaryChainableOperation
        {
            private int color;
            /// <summary>
            /// Defaults to true, which copies the channel byte unchanged under a GrayGammaCorrected
            /// palette. When false, the byte is converted to a linear value and the palette is
            /// GrayLinear.
            /// </summary>
            private bool gammaCorrection = true;

            public Extract()
            {
            }

            public Extract(int color)
            {
                this.color = color;
            }

            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            public int Color
            {
                get { return color; }
                set { color = value; }
            }

            public Bitmap Apply(Bitmap source)
            {
                // The output keeps the source size; the palette chosen below matches how
                // Apply(BitmapData) encodes the values.
                Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format8bppIndexed);
                if (GammaCorrection)
                {
                    Image8.SetColorMap(destination, Image8.ColorMapType.GrayGammaCorrected);
                }
                else
                {
                    Image8.SetColorMap(destination, Image8.ColorMapType.GrayLinear);
                }
                Apply(source, destination);
                return destination;
            }

            public void Apply(Bitmap source, Bitmap destination)
            {
                // Both locks use the source size, so the destination must be at least as large.
                // The source must be 24 bit, because the loop reads three bytes per pixel.
                Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);
                Apply(sourceData, destinationData);
                source.UnlockBits(sourceData);
                destination.UnlockBits(destinationData);
            }

            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                byte* sourcePixel = (byte*)sourceData.Scan0.ToPointer();
                byte* destinationPixel = (byte*)destinationData.Scan0.ToPointer();

                // determine offset; blue=2, red=0
                int offset = 2 - this.color;

                // Pixels are stored blue, green, red, so color 0 gives offset 2 and color 2 gives
                // offset 0. Each row's source pointer starts at that byte and steps 3.
                for (int y = 0; y < sourceData.Height; y++)
                {
                    byte* source = (byte*)(sourcePixel + y * sourceData.Stride + offset);
                    byte* destination = (byte*)(destinationPixel + y * destinationData.Stride);

                    for (int x = 0; x < sourceData.Width; x++)
                    {
                        if (gammaCorrection)
                        {
                            *destination = *source;
                        }
                        else
                        {
                            // Divides by 255 to get 0..1, removes gamma with
                            // InverseGammaCorrection, and scales back to 0..255 through
                            // Image.ToByte.
                            double value = ColorUtil.InverseGammaCorrection((double)(*source) / 255.0);
                            Byte vvv = (Byte)(Image.ToByte(255.0 * value));
                            *destination = vvv;
                        }
                        source += 3;
                        destination++;
                    }
                }
            }
        }

        public partial class Merge : ITernaryOperation
        {
            /// <summary>
            /// Defaults to false, so planes are gamma encoded unless the property is set; Extract's
            /// default is true.
            /// </summary>
            private bool gammaCorrection;

            public Merge()
            {
            }

            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            /// <summary>
            /// The output takes source1's size and is always 24 bit RGB; source2 and source3 must
            /// be at least as large.
            /// </summary>
            public Bitmap Apply(Bitmap source1, Bitmap source2, Bitmap source3)
            {
                Bitmap destination = new Bitmap(source1.Width, source1.Height, PixelFormat.Format24bppRgb);
                Apply(source1, source2, source3, destination);
                return destination;
            }

            public void Apply(Bitmap source1, Bitmap source2, Bitmap source3, Bitmap destination)
            {
                // All four locks use source1's rectangle. Each source is read at one byte per
                // pixel, so 8 bit planes are expected.
                Rectangle rect = new Rectangle(0, 0, source1.Width, source1.Height);
                BitmapData sd1 = source1.LockBits(rect, ImageLockMode.ReadOnly, source1.PixelFormat);
                BitmapData sd2 = source2.LockBits(rect, ImageLockMode.ReadOnly, source2.PixelFormat);
                BitmapData sd3 = source3.LockBits(rect, ImageLockMode.ReadOnly, source3.PixelFormat);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);

                Apply(sd1, sd2, sd3, destinationData);

                source1.UnlockBits(sd1);
                source2.UnlockBits(sd2);
                source3.UnlockBits(sd3);
                destination.UnlockBits(destinationData);
            }

            /// <summary>
            /// Merges three 8-bit planes into the red, green and blue channels of a 24-bit image.
            /// Without GammaCorrection the plane values are linear and are gamma encoded, the
            /// reverse of Extract.
            /// </summary>
            public unsafe void Apply(BitmapData source1Data, BitmapData source2Data, BitmapData source3Data, BitmapData destinationData)
            {
                // Plane c lands at byte 2 - c, so source1 fills red at offset 2 and source3 fills
                // blue at offset 0. Loops run over the destination size, and each plane row is
                // found from that plane's own stride.
                BitmapData[] sources = { source1Data, source2Data, source3Data };
                for (int y = 0; y < destinationData.Height; y++)
                {
                    byte* destination = (byte*)destinationData.Scan0.ToPointer() + y * destinationData.Stride;
                    for (int x = 0; x < destinationData.Width; x++)
                    {
                        for (int c = 0; c < 3; c++)
                        {
                            byte value = *((byte*)sources[c].Scan0.ToPointer() + y * sources[c].Stride + x);
                            // In memory a 24bpp pixel is stored blue, green, red.
                            destination[2 - c] = gammaCorrection ? value
                                : (byte)Image.ToByte(255.0 * ColorUtil.GammaCorrection(value / 255.0));
                        }
                        destination += 3;
                    }
                }
            }
        }

        /// <summary>
        /// Keeps each pixel's colour but sets its CIELab lightness to 50, so all pixels share one
        /// lightness. Apply copies the source into a new or given 24 bit destination and then runs
        /// the in-place pass on it.
        /// </summary>
        public class Chroma : IUnaryOperation, IUnaryInPlaceOperation, IUnaryInPlaceChainableOperation
        {
            public Chroma()
            {
            }

            public Bitmap Apply(Bitmap source)
            {
                Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format24bppRgb);
                Apply(source, destination);
                return destination;
            }

            public void Apply(Bitmap source, Bitmap destination)
            {
                Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);
                // The source is unlocked right after the copy; the destination stays locked for
                // the in-place pass.
                Image.CopyData(sourceData, destinationData);
                source.UnlockBits(sourceData);

                ApplyInPlace(destinationData);

                destination.UnlockBits(destinationData);
            }

            public void ApplyInPlace(Bitmap destination)
            {
                Rectangle rect = new Rectangle(0, 0, destination.Width, destination.Height);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);

                ApplyInPlace(destinationData);

                destination.UnlockBits(destinationData);
            }

            /// <summary>
            /// Expects 24 bit data. RGB and LAB are allocated once and reused for every pixel. Only
            /// index 0 of LAB, the L value, is replaced before converting back; the other two
            /// components are kept.
            /// </summary>
            public unsafe void ApplyInPlace(BitmapData data)
            {
                byte* pixel0 = (byte*)data.Scan0.ToPointer();
                int x, y;
                byte* pixel;
                int[] RGB = new int[3];
                double[] LAB = new double[3];
                for (y = 0; y < data.Height; y++)
                {
                    pixel = pixel0 + y * data.Stride;
                    for (x = 0; x < data.Width; x++)
                    {
                        GetPixel(pixel, RGB);
                        ColorUtil.GammasRGBToCIELab(RGB, LAB);
                        LAB[0] = 50;
                        ColorUtil.CIELabToGammasRGB(LAB, RGB);
                        SetPixel(pixel, RGB);
                        pixel += 3;
                    }
                }
            }
        }

        /// <summary>
        /// Turns a 24 bit image into an 8 bit gray image from the CIE luminance that ColorUtil
        /// computes from the gamma encoded RGB values.
        /// </summary>
        public class Luminance : IUnaryOperation, IUnaryChainableOperation
        {
            public Luminance()
            {
            }

            public Bitmap Apply(Bitmap source)
            {
                Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format8bppIndexed);
                // A GrayGammaCorrected palette, the same one Extract uses by default.
                Image8.SetColorMap(destination, Image8.ColorMapType.GrayGammaCorrected);
                Apply(source, destination);
                return destination;
            }

            public void Apply(Bitmap source, Bitmap destination)
            {
                Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);
                Apply(sourceData, destinationData);
                source.UnlockBits(sourceData);
                destination.UnlockBits(destinationData);
            }

            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                byte* sourcePixel0 = (byte*)sourceData.Scan0.ToPointer();
                byte* destinationPixel0 = (byte*)destinationData.Scan0.ToPointer();
                int[] RGB = new int[3];
                byte* sourcePixel, destinationPixel;
                for (int y = 0; y < sourceData.Height; y++)
                {
                    sourcePixel = sourcePixel0 + y * sourceData.Stride;
                    destinationPixel = destinationPixel0 + y * destinationData.Stride;
                    for (int x = 0; x < sourceData.Width; x++)
                    {
                        Image24.GetPixel(sourcePixel, RGB);
                        // The value is then scaled by 2.55: 100 becomes 255, and 50 becomes 127.5
                        // before Image.ToByte.
                        double L = ColorUtil.GammaRGBToCIELuminance(RGB);
                        *(destinationPixel) = Image.ToByte(2.55f * L);
                        sourcePixel += 3;
                        destinationPixel++;
                    }
                }
            }
        }

        /// <summary>
        /// Follows Luminance step by step, but computes CIE lightness and uses a GrayUniform
        /// palette.
        /// </summary>
        public class Lightness : IUnaryOperation, IUnaryChainableOperation
        {
            public Lightness()
            {
            }

            public Bitmap Apply(Bitmap source)
            {
                Bitmap destination = new Bitmap(source.Width, source.Height, PixelFormat.Format8bppIndexed);
                Image8.SetColorMap(destination, Image8.ColorMapType.GrayUniform);
                Apply(source, destination);
                return destination;
            }

            public void Apply(Bitmap source, Bitmap destination)
            {
                Rectangle rect = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(rect, ImageLockMode.ReadOnly, source.PixelFormat);
                BitmapData destinationData = destination.LockBits(rect, ImageLockMode.ReadWrite, destination.PixelFormat);
                Apply(sourceData, destinationData);
                source.UnlockBits(sourceData);
                destination.UnlockBits(destinationData);
            }

            public unsafe void Apply(BitmapData sourceData, BitmapData destinationData)
            {
                byte* sourcePixel0 = (byte*)sourceData.Scan0.ToPointer();
                byte* destinationPixel0 = (byte*)destinationData.Scan0.ToPointer();
                int[] RGB = new int[3];
                byte* sourcePixel, destinationPixel;
                for (int y = 0; y < sourceData.Height; y++)
                {
                    sourcePixel = sourcePixel0 + y * sourceData.Stride;
                    destinationPixel = destinationPixel0 + y * destinationData.Stride;
                    for (int x = 0; x < sourceData.Width; x++)
                    {
                        Image24.GetPixel(sourcePixel, RGB);
                        // Scaled by 2.55 as in Luminance; L = 40 gives 102.
                        double L = ColorUtil.GammaRGBToCIELightness(RGB);
                        *(destinationPixel) = Image.ToByte(2.55 * L);
                        sourcePixel += 3;
                        destinationPixel++;
                    }
                }
            }
        }
    }
}
