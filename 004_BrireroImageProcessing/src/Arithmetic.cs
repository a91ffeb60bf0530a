using System;
using System.Drawing;
using System.Drawing.Imaging;

namespace Brirero.ImageProcessing
{
    /// <summary>
    /// Arithmetic operations on images.
    /// </summary>
    public class Arithmetic
    {
        /// <summary>
        /// Performs addition of two images
        ///  </summary>
        public class Add : IBinaryOperation, IRectangleRestrictedOperation, 
            IBinaryInPlaceChainableOperation
        {
            /// <summary>
            /// An empty rectangle means the whole image. Util.LoopRectangle turns it into the full
            /// bounds.
            /// </summary>
            private Rectangle rectangle = Rectangle.Empty;
            /// <summary>
            /// The default of 0.5 averages the two images, so two full-scale values stay in range:
            /// (255 + 255) * 0.5 = 255.
            /// </summary>
            private double[] scaleFactor = new double[1]{0.5};
            private bool gammaCorrection = true;

            /// <summary>
            /// Gets and sets the rectangle in which the operation will operate (interior coordinate).
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { this.rectangle = value; }
            }

            /// <summary>
            /// Gets and sets the scale factor for the result.
            /// </summary>
            public double[] ScaleFactor
            {
                get { return scaleFactor; }
                set { scaleFactor = value; }
            }


            /// <summary>
            /// Gets or sets the boolean 
            /// value to determine if gamma correction should be applied in the operation
            /// </summary>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            /// <summary>
            /// Creates a new bitmap that is the sum of the source bitmaps.
            /// </summary>
            /// <param name="source1">Source bitmap.</param>
            /// <param name="source2">Source bitmap.</param>
            /// <returns>The resulting bitmap.</returns>
            public Bitmap Apply(Bitmap source1, Bitmap source2)
            {
                // The result is worked out on a copy, so source1 is left unchanged.
                Bitmap result = Image.Copy(source1);
                ApplyInPlace(result, source2);
                return result;
            }

            /// <summary>
            /// Applies the IBinaryOperation to the source <see cref="Bitmap"/> and places the result in the destination <see cref="Bitmap"/>.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <param name="destination">Destination bitmap.</param>
            public void Apply(Bitmap source1, Bitmap source2, Bitmap destination)
            {
                // destination first gets source1's pixels and is then changed in place with
                // source2.
                Image.CopyData(source1, destination);
                ApplyInPlace(destination, source2);
            }

            /// <summary>
            ///  Performs in-place modification of the source image.
            /// </summary>
            /// <param name="source1">The first source image.</param>
            /// <param name="source2">The second source image.</param>
            public void ApplyInPlace(Bitmap source1, Bitmap source2)
            {
                // Both images are locked with source1's bounds, so source2 must be at least as
                // large as source1, or LockBits throws.
                Rectangle bounds = new Rectangle(0, 0, source1.Width, source1.Height);

                BitmapData source1Data = source1.LockBits(
                    bounds, ImageLockMode.ReadWrite, source1.PixelFormat);

                BitmapData source2Data = source2.LockBits(
                    bounds, ImageLockMode.ReadOnly, source2.PixelFormat);

                // The unlocked pixels are only valid between LockBits and UnlockBits, so all work
                // happens inside this call.
                ApplyInPlace(source1Data, source2Data);

                source1.UnlockBits(source1Data);
                source2.UnlockBits(source2Data);
            }

            /// <summary>
            /// Performs in-place modification for Bitmap(s) in BitmapData.
            /// </summary>
            /// <param name="source1Data">Source BitmapData 1.</param>
            /// <param name="source2Data">Source BitmapData 2.</param>
            public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data)
            {
                // Both images are walked in lockstep with one stride and one offset, so they must
                // share a pixel format.
                if (source1Data.PixelFormat != source2Data.PixelFormat) 
                    throw new ArgumentException("Incompatible formats between source and destination image");

                byte* p1 = (byte*)source1Data.Scan0.ToPointer();
                byte* p2 = (byte*)source2Data.Scan0.ToPointer();

                // Only source1's stride is used for both pointers, so source2 must have the same
                // row layout.
                int stride = source1Data.Stride;
                int x;
                int offset;
                // The loop runs over the given rectangle clipped to the image. If they do not
                // overlap, no pixel is touched.
                Rectangle actualRectangle = Util.LoopRectangle(Rectangle, source1Data);

                switch (source1Data.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int[] pixel1 = new int[3];
                        int[] pixel2 = new int[3];
                        double[] linear1 = new double[3];
                        double[] linear2 = new double[3];
                        // A single scale value is copied to all three channels. Three values give
                        // one factor per channel.
                        double[] s = Util.ToTriplet(scaleFactor);
                        double[] lut = null;
                        // The lookup table is fetched once, outside the pixel loops, and is only
                        // used on the gamma path.
                        if (gammaCorrection)
						{
                            lut = ColorUtil.GetInverseGammaLUT();
                        }

                        for (int y=actualRectangle.Top; y<actualRectangle.Bottom; y++)
                        {
                            // Each pixel takes 3 bytes, so column Left starts at byte Left * 3 of
                            // row y.
                            offset = y*stride + actualRectangle.Left * 3;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;

                            // The gamma test is made per row rather than per pixel, so each inner
                            // loop stays branch-free.
                            if (gammaCorrection)
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    // Both pixels are linearised first, so the sum is taken in
                                    // linear light, not on gamma-encoded bytes.
                                    ColorUtil.GammaRGBToRGB(pixel1, linear1, lut);
                                    ColorUtil.GammaRGBToRGB(pixel2, linear2, lut);

                                    // With the default 0.5 this is the linear mean. For example,
                                    // linear 0.2 and 0.6 give 0.4 before gamma encoding.
                                    linear1[0] = (linear1[0] + linear2[0]) * s[0];
                                    linear1[1] = (linear1[1] + linear2[1]) * s[1];
                                    linear1[2] = (linear1[2] + linear2[2]) * s[2];

                                    // The linear result is gamma-encoded back into the int buffer
                                    // before it is written.
                                    ColorUtil.RGBToGammaRGB(linear1, pixel1);

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
							}
                            else
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    // The sum is taken in double before scaling, so it cannot wrap
                                    // a byte. For example, (200 + 100) * 0.5 = 150.
                                    pixel1[0] = (int)Math.Round((double)(pixel1[0] + pixel2[0]) * s[0]);
                                    pixel1[1] = (int)Math.Round((double)(pixel1[1] + pixel2[1]) * s[1]);
                                    pixel1[2] = (int)Math.Round((double)(pixel1[2] + pixel2[2]) * s[2]);

                                    Image24.SetPixel(q1, pixel1);
                                    q1 += 3;
                                    q2 += 3;
                                }
                            }
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            // An 8-bit image has one byte per pixel, so the row start is y *
                            // stride + Left.
                            offset = y * stride + actualRectangle.Left;
                            byte* q1 = p1 + offset;
                            byte* q2 = p2 + offset;
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                *q1 = Image.ToByte(((double)*q1 + (double)*q2) * scaleFactor[0]);
                                q1++;
                                q2++;
                            }
                        }
                        break;
                    case PixelFormat.Format1bppIndexed:
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            // For 1-bit images each byte holds 8 pixels. For example, Left = 13
                            // starts at byte 1, bit 5.
                            offset = y * stride + actualRectangle.Left / 8;
                            byte* q1 = p1 + offset;
                            byte* q2 = p2 + offset;
                            // A row may start part-way through a byte, so the bit position is
                            // carried separately from the pointer.
                            int bitOffset = actualRectangle.Left % 8;
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                bool t1 = Image1.GetPixel(q1, bitOffset);
                                bool t2 = Image1.GetPixel(q2, bitOffset);

                                // For binary images, adding is a logical OR: the pixel is set if
                                // it is set in either input.
                                Image1.SetPixel(q1, bitOffset, t1 || t2);

                                // After bit 7 both pointers move on to the next byte together, so
                                // the bit position stays in sync for both images.
                                if (bitOffset == 7)
                                {
                                    bitOffset = 0;
                                    q1++;
                                    q2++;
                                }
                                else
                                {
                                    bitOffset++;
                                }
                            }
                        }
                        break;
                    default:
                        throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
                }
            }
        }

        /// <summary>
        /// Performs subtraction of two images
        ///  </summary>
        public class Subtract : IBinaryOperation, IRectangleRestrictedOperation, 
            IBinaryInPlaceChainableOperation
        {
            private Rectangle rectangle;
            /// <summary>
            /// With the default offset of 0.5, two equal images give mid-grey. In the 8-bit path
            /// that is 0.5 * 255 = 127.5, which rounds to 128.
            /// </summary>
            private double[] offset = new double[1]{0.5};
            /// <summary>
            /// A scale of 0.5 keeps the full difference range -255..255 within one byte's span
            /// around the offset.
            /// </summary>
            private double[] scaleFactor = new double[1]{0.5};
            private bool gammaCorrection = true;

            /// <summary>
            /// Gets and sets the rectangle in which the operation will operate (interior coordinate).
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { this.rectangle = value; }
            }


            /// <summary>
            /// Gets and sets the offset for the result in the range from -0.5 to 0.5.
            /// </summary>
            public double[] Offset
            {
                get { return offset; }
                set { offset = value; }
            }

            /// <summary>
            /// Gets and sets the scale factor for the result.
            /// </summary>
            public double[] ScaleFactor
            {
                get { return scaleFactor; }
                set { scaleFactor = value; }
            }

            /// <summary>
            /// Gets or sets the boolean 
            /// value to determine if gamma correction should be applied in the operation
            /// </summary>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            /// <summary>
            /// Returns a new bitmap that is the result of applying IBinaryOperation to the two source bitmaps.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <returns>The resulting bitmap.</returns>
            public Bitmap Apply(Bitmap source1, Bitmap source2)
            {
                Bitmap result = Image.Copy(source1);
                ApplyInPlace(result, source2);
                return result;
            }

            /// <summary>
            /// Applies the IBinaryOperation to the source <see cref="Bitmap"/> and places the result in the destination <see cref="Bitmap"/>.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <param name="destination">Destination bitmap.</param>
            public void Apply(Bitmap source1, Bitmap source2, Bitmap destination)
            {
                Image.CopyData(source1, destination);
                ApplyInPlace(destination, source2);
            }

            /// <summary>
            /// Performs in-place modification of the source image.
            /// </summary>
            /// <param name="source1">The minuend.</param>
            /// <param name="source2">The substracted image.</param>
            public void ApplyInPlace(Bitmap source1, Bitmap source2)
            {
                Rectangle bounds = new Rectangle(0, 0, source1.Width, source1.Height);

                BitmapData source1Data = source1.LockBits(
                    bounds, ImageLockMode.ReadWrite, source1.PixelFormat);
                BitmapData source2Data = source2.LockBits(
                    bounds, ImageLockMode.ReadOnly, source2.PixelFormat);

                ApplyInPlace(source1Data, source2Data);

                source1.UnlockBits(source1Data);
                source2.UnlockBits(source2Data);
            }

            /// <summary>
            /// Performs in-place modification for Bitmap(s) in BitmapData.
            /// </summary>
            /// <param name="source1Data">Source BitmapData 1.</param>
            /// <param name="source2Data">Source BitmapData 2.</param>
            public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data)
            {
                if (source1Data.PixelFormat != source2Data.PixelFormat) 
                    throw new ArgumentException("Incompatible formats between source and destination image");

                byte* p1 = (byte*)source1Data.Scan0.ToPointer();
                byte* p2 = (byte*)source2Data.Scan0.ToPointer();

                int stride = source1Data.Stride;
                int x;
                int offset;
                Rectangle actualRectangle = Util.LoopRectangle(rectangle, source1Data);

                switch (source1Data.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int[] pixel1 = new int[3], pixel2 = new int[3];
                        double[] linear1 = new double[3], linear2 = new double[3];
                        double[] s = Util.ToTriplet(scaleFactor);
                        // Offset is expanded to three channels in the same way as the scale
                        // factor.
                        double[] o = Util.ToTriplet(this.offset);
                        double[] lut = null;

                        if (gammaCorrection)
						{
                            lut = ColorUtil.GetInverseGammaLUT();
                        }

                        for (int y=actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            offset = y * stride + actualRectangle.Left * 3;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;

                            if (gammaCorrection)
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    ColorUtil.GammaRGBToRGB(pixel1, linear1, lut);
                                    ColorUtil.GammaRGBToRGB(pixel2, linear2, lut);

                                    // On the gamma path the offset is in linear 0..1 units, so it
                                    // is added without the 255 factor.
                                    linear1[0] = o[0] + s[0] * (linear1[0] - linear2[0]);
                                    linear1[1] = o[1] + s[1] * (linear1[1] - linear2[1]);
                                    linear1[2] = o[2] + s[2] * (linear1[2] - linear2[2]);

                                    ColorUtil.RGBToGammaRGB(linear1, pixel1);

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
							}
                            else
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    // Off the gamma path the offset is multiplied by 255 to put it
                                    // in byte units. For example, 0.5 * 255 + 0.5 * (100 - 40) =
                                    // 157.5, which rounds to 158.
                                    pixel1[0] = (int)Math.Round(o[0] * 255.0 + s[0] * (double)(pixel1[0] - pixel2[0]));
                                    pixel1[1] = (int)Math.Round(o[1] * 255.0 + s[1] * (double)(pixel1[1] - pixel2[1]));
                                    pixel1[2] = (int)Math.Round(o[2] * 255.0 + s[2] * (double)(pixel1[2] - pixel2[2]));

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
                            }
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        // The offset and scale are read once, outside the loop. Only the first
                        // value of each array is used for 8-bit images.
                        double from = this.offset[0] * 255.0;
                        double scale = scaleFactor[0];
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            offset = y * stride + actualRectangle.Left;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                *q1 = Image.ToByte(Math.Round(from + scale * (double)(*q1 - *q2)));

                                q1++;
                                q2++;
                            }
                        }
                        break;
                    case PixelFormat.Format1bppIndexed:
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            offset = y * stride + actualRectangle.Left / 8;
                            byte* q1 = p1 + offset;
                            byte* q2 = p2 + offset;
                            int bitOffset = actualRectangle.Left % 8; 
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                bool t1 = Image1.GetPixel(q1, bitOffset);
                                bool t2 = Image1.GetPixel(q2, bitOffset);
                                bool newValue;

                                // The pixel stays set only when it is set in source1 and clear in
                                // source2, that is t1 AND NOT t2.
                                if (!t1 || t2)
                                    newValue = false;
                                else
                                    newValue = true;

                                Image1.SetPixel(q1, bitOffset, newValue);

                                if (bitOffset == 7)
                                {
                                    bitOffset = 0;
                                    q1++;
                                    q2++;
                                }
                                else
                                {
                                    bitOffset++;
                                }
                            }
                        }
                        break;
                    default:
                        throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
                }
            }
        }

        /// <summary>
        /// Performs division of two images</summary>
        public class Divide : IBinaryOperation, IRectangleRestrictedOperation, 
            IBinaryInPlaceChainableOperation
        {
            private Rectangle rectangle = Rectangle.Empty;
            /// <summary>
            /// The default scale of 1.0 leaves the plain ratio unchanged.
            /// </summary>
            private double[] scaleFactor = new double[1]{1.0};
            private bool gammaCorrection = true;

            /// <summary>
            /// Gets and sets the rectangle in which the operation will operate (interior coordinate).
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { this.rectangle = value; }
            }

            /// <summary>
            /// Gets and sets the scale factor for the result.
            /// </summary>
            public double[] ScaleFactor
            {
                get { return scaleFactor; }
                set { scaleFactor = value; }
            }


            /// <summary>
            /// Gets or sets the boolean 
            /// value to determine if gamma correction should be applied in the operation
            /// </summary>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            /// <summary>
            /// Returns a new bitmap that is the result of applying IBinaryOperation to the two source bitmaps.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <returns>The resulting bitmap.</returns>
            public Bitmap Apply(Bitmap source1, Bitmap source2)
            {
                Bitmap result = Image.Copy(source1);
                ApplyInPlace(result, source2);
                return result;
            }

            /// <summary>
            /// Applies the IBinaryOperation to the source <see cref="Bitmap"/> and places the result in the destination <see cref="Bitmap"/>.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <param name="destination">Destination bitmap.</param>
            public void Apply(Bitmap source1, Bitmap source2, Bitmap destination)
            {
                Image.CopyData(source1, destination);
                ApplyInPlace(destination, source2);
            }

            /// <summary>
            ///  Performs in-place modification of the source image.
            /// </summary>
            /// <param name="source1">Dividend.</param>
            /// <param name="source2">Divisor.</param>
            public void ApplyInPlace(Bitmap source1, Bitmap source2)
            {
                Rectangle bounds = new Rectangle(0, 0, source1.Width, source1.Height);
                BitmapData source1Data = source1.LockBits(
                    bounds, ImageLockMode.ReadWrite, source1.PixelFormat);
                BitmapData source2Data = source2.LockBits(
                    bounds, ImageLockMode.ReadOnly, source2.PixelFormat);

                ApplyInPlace(source1Data, source2Data);

                source1.UnlockBits(source1Data);
                source2.UnlockBits(source2Data);
            }

            /// <summary>
            /// Performs in-place modification for Bitmap(s) in BitmapData.
            /// </summary>
            /// <param name="source1Data">Source BitmapData 1.</param>
            /// <param name="source2Data">Source BitmapData 2.</param>
            public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data)
            {
                if (source1Data.PixelFormat != source2Data.PixelFormat) 
                    throw new ArgumentException("Incompatible formats between source and destination image");

                byte* p1 = (byte*)source1Data.Scan0.ToPointer();
                byte* p2 = (byte*)source2Data.Scan0.ToPointer();

                int stride = source1Data.Stride;
                int x;
                int offset;
                Rectangle actualRectangle = Util.LoopRectangle(Rectangle, source1Data);


                switch (source1Data.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int i, j;
                        int[] pixel1 = new int[3], pixel2 = new int[3];
                        double[] linear1 = new double[3], linear2 = new double[3];
                        double[] s = Util.ToTriplet(scaleFactor);
                        double[] lut = null;

                        if (gammaCorrection)
						{
                            lut = ColorUtil.GetInverseGammaLUT();
                        }
                        for (i = actualRectangle.Top; i < actualRectangle.Bottom; i++)
                        {
                            offset = i * stride + actualRectangle.Left * 3;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;

                            if (gammaCorrection)
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    ColorUtil.GammaRGBToRGB(pixel1, linear1, lut);
                                    ColorUtil.GammaRGBToRGB(pixel2, linear2, lut);

                                    for (j=0; j < 3; j++)
                                    {
                                        // A zero linear divisor gives full intensity, 1.0, rather
                                        // than a division by zero.
                                        if (linear2[j] > 0.0)
                                            linear1[j] = s[j] * linear1[j] / linear2[j];
                                        else
                                            linear1[j] = 1.0;
                                    }
                                    ColorUtil.RGBToGammaRGB(linear1, pixel1);

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
							}
                            else
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    for (j=0; j<3; j++)
                                    {
                                        // A zero divisor byte writes 1 into that channel instead
                                        // of dividing.
                                        if (pixel2[j] > 0)
                                            pixel1[j] = Image.ToByte((double)pixel1[j] * 255.0 * s[j] / pixel2[j]);
                                        else
                                            pixel1[j] = 1;
                                    }

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
                            }
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            offset = y * stride + actualRectangle.Left;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                // A zero divisor gives 255. Otherwise the ratio is scaled to
                                // bytes, for example 100 * 255 / 200 = 127.5, which rounds to 128.
                                if (*q2 > 0)
                                    *q1 = Image.ToByte(Math.Round((double)*q1 * 255.0 * scaleFactor[0] / *q2));
                                else
                                    *q1 = 255;
                                q1++;
                                q2++;
                            }
                        }
                        break;
                    default:
                        throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
                }
            }
        }

        /// <summary>
        /// Performs multiplication of two images
        ///  </summary>
        public class Multiply : IBinaryOperation, IRectangleRestrictedOperation, 
            IBinaryInPlaceChainableOperation
        {
            private Rectangle rectangle;
            /// <summary>
            /// The default scale of 1.0 leaves the linear product unchanged.
            /// </summary>
            private double[] scaleFactor = new double[1]{1.0};
            private bool gammaCorrection = true;

            /// <summary>
            /// Gets and sets the rectangle in which the operation will operate (interior coordinate).
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { this.rectangle = value; }
            }


            /// <summary>
            /// Gets and sets the scale factor for the result.
            /// </summary>
            public double[] ScaleFactor
            {
                get { return scaleFactor; }
                set { scaleFactor = value; }
            }

            /// <summary>
            /// Gets or sets the boolean 
            /// value to determine if gamma correction should be applied in the operation
            /// </summary>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }

            /// <summary>
            /// Returns a new bitmap that is the result of applying IBinaryOperation to the two source bitmaps.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <returns>The resulting bitmap.</returns>
            public Bitmap Apply(Bitmap source1, Bitmap source2)
            {
                Bitmap result = Image.Copy(source1);
                ApplyInPlace(result, source2);
                return result;
            }

            /// <summary>
            /// Applies the IBinaryOperation to the source <see cref="Bitmap"/> and places the result in the destination <see cref="Bitmap"/>.
            /// </summary>
            /// <param name="source1">Source bitmap 1.</param>
            /// <param name="source2">Source bitmap 2.</param>
            /// <param name="destination">Destination bitmap.</param>
            public void Apply(Bitmap source1, Bitmap source2, Bitmap destination)
            {
                Image.CopyData(source1, destination);
                ApplyInPlace(destination, source2);
            }

            /// <summary>
            /// Performs in-place modification of the source image.
            /// </summary>
            /// <param name="source1">Source image.</param>
            /// <param name="source2">Source image.</param>
            public void ApplyInPlace(Bitmap source1, Bitmap source2)
            {
                Rectangle bounds = new Rectangle(0, 0, source1.Width, source1.Height);

                BitmapData source1Data = source1.LockBits(
                    bounds, ImageLockMode.ReadWrite, source1.PixelFormat);

                BitmapData source2Data = source2.LockBits(
                    bounds, ImageLockMode.ReadOnly, source2.PixelFormat);

                ApplyInPlace(source1Data, source2Data);

                source1.UnlockBits(source1Data);
                source2.UnlockBits(source2Data);
            }

            /// <summary>
            /// Performs in-place modification for Bitmap(s) in BitmapData.
            /// </summary>
            /// <param name="source1Data">Source BitmapData 1.</param>
            /// <param name="source2Data">Source BitmapData 2.</param>
            public unsafe void ApplyInPlace(BitmapData source1Data, BitmapData source2Data)
            {
                if (source1Data.PixelFormat != source2Data.PixelFormat) 
                    throw new ArgumentException("Incompatible formats between source and destination image");

                byte* p1 = (byte*)source1Data.Scan0.ToPointer();
                byte* p2 = (byte*)source2Data.Scan0.ToPointer();

                int stride = source1Data.Stride;
                int x;
                int offset;
                Rectangle actualRectangle = Util.LoopRectangle(Rectangle, source1Data);

                switch (source1Data.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int[] pixel1 = new int[3];
                        int[] pixel2 = new int[3];
                        double[] linear1 = new double[3];
                        double[] linear2 = new double[3];
                        double[] s = Util.ToTriplet(scaleFactor);
                        double[] lut = null;

                        if (gammaCorrection)
						{
                            lut = ColorUtil.GetInverseGammaLUT();
                        }

                        for (int y=actualRectangle.Top; y<actualRectangle.Bottom; y++)
                        {
                            offset = y*stride + actualRectangle.Left * 3;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;

                            if (gammaCorrection)
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    ColorUtil.GammaRGBToRGB(pixel1, linear1, lut);
                                    ColorUtil.GammaRGBToRGB(pixel2, linear2, lut);

                                    // The product is taken in linear 0..1 light, so it never
                                    // exceeds 1 when the scale is 1. For example, 0.5 * 0.5 =
                                    // 0.25.
                                    linear1[0] = s[0] * linear1[0] * linear2[0];
                                    linear1[1] = s[1] * linear1[1] * linear2[1];
                                    linear1[2] = s[2] * linear1[2] * linear2[2];

                                    ColorUtil.RGBToGammaRGB(linear1, pixel1);

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
							}
                            else
                            {
                                for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q1, pixel1);
                                    Image24.GetPixel(q2, pixel2);

                                    pixel1[0] = Image.ToByte(s[0] * pixel1[0] * pixel2[0] / 255.0);
                                    pixel1[1] = Image.ToByte(s[1] * pixel1[1] * pixel2[1] / 255.0);
                                    pixel1[2] = Image.ToByte(s[2] * pixel1[2] * pixel2[2] / 255.0);

                                    Image24.SetPixel(q1, pixel1);
                                    q1+=3;
                                    q2+=3;
                                }
                            }
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            offset = y * stride + actualRectangle.Left;
                            byte *q1 = p1 + offset;
                            byte *q2 = p2 + offset;
                            for (x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                *q1 = Image.ToByte(Math.Round(*q1 * scaleFactor[0] * *q2 / 255.0));
                                q1++;
                                q2++;
                            }
                        }
                        break;
                    default:
                        throw new ArgumentException("This filter does not support " + source1Data.PixelFormat.ToString());
                }
            }
        }

        /// <summary>
        /// Performs scaling on an image.
        /// Offset and scale factor are computed independently for 
        /// each channel (see <see cref="Statistics.Extrema"/>).
        /// </summary>
        public class Scale: IUnaryOperation, IRectangleRestrictedOperation, 
            IUnaryInPlaceChainableOperation
        {
            private Rectangle rectangle;
            /// <summary>
            /// The default offset 0 and scale 1 leave the image unchanged.
            /// </summary>
            private double[] offset = new double[1]{0.0};
            private double[] scaleFactor = new double[1]{1.0};
            private bool gammaCorrection = true;

            /// <summary>
            /// Gets and sets the rectangle in which the operation will operate (interior coordinate).
            /// </summary>
            public Rectangle Rectangle
            {
                get { return rectangle; }
                set { this.rectangle = value; }
            }

            /// <summary>
            /// Gets and sets the offset for the result.
            /// </summary>
            /// <remarks>Unlike other scaling methods offset is within the range of 0 to 1.</remarks>
            public double[] Offset
            {
                get { return offset; }
                set { offset = value; }
            }

            /// <summary>
            /// Gets and sets the scale factor for the result.
            /// </summary>
            public double[] ScaleFactor
            {
                get { return scaleFactor; }
                set { scaleFactor = value; }
            }

            /// <summary>
            /// Gets or sets the boolean 
            /// value to determine if gamma correction should be applied in the operation
            /// </summary>
            public bool GammaCorrection
            {
                get { return gammaCorrection; }
                set { gammaCorrection = value; }
            }


            /// <summary>
            /// Determines the Offset and ScaleFactor values automatically
            /// based on the extrema of the given bitmap.
            /// </summary>
            /// <param name="bitmap">The bitmap used to determine the scaling values.</param>
            public void DetermineAutoOffsetAndScale(Bitmap bitmap)
            {
                // extrema[0] holds the per-channel minima and extrema[1] the maxima. The array
                // length sets the channel count.
                byte[][] extrema = Statistics.Extrema(bitmap);
                double[] offset = new double[extrema[0].GetLength(0)];
                double[] scaleFactor = new double[extrema[0].GetLength(0)];

                for (int i=0; i < offset.GetLength(0); i++)
                {
                    double min = InApplyUnits(extrema[0][i], offset.Length);
                    double max = InApplyUnits(extrema[1][i], offset.Length);
                    // The offset is minus the channel minimum, since Apply adds it.
                    offset[i] = -min;
                    // The scale is 1 / (max - min). For example, min 0.2 and max 0.7 give 2. If
                    // max equals min, the double division gives infinity and does not throw.
                    scaleFactor[i] = 1.0 / (max + offset[i]);
                }
                // Both arrays are replaced together, so Offset and ScaleFactor always describe the
                // same channel count.
                this.offset = offset;
                this.scaleFactor = scaleFactor;
            }

            
            /// <summary>
            /// Determines the Offset and ScaleFactor values automatically
            /// based on the histogram distribution of the given bitmap.
            /// </summary>
            /// <param name="bitmap">The bitmap used to determine the scaling values.</param>
            /// <param name="lowPercentile">The low cutoff percentile for the linear transformation.</param>
            /// <param name="hiPercentile">The high cutoff percentile for the linear transformation.</param>
            public void DetermineAutoOffsetAndScale(Bitmap bitmap, int lowPercentile, int hiPercentile)
            {
                int[][] histogram = Statistics.Histogram(bitmap);
                // Percentiles are taken over every pixel of the bitmap, not only the rectangle.
                int size = bitmap.Width * bitmap.Height;
                // Integer division truncates. For example, 100x100 pixels at 5% gives 500, and at
                // 95% gives 9500.
                int lowSum = (int)((size * lowPercentile) / 100);
                int hiSum = (int)((size * hiPercentile) / 100);
                DetermineAutoOffsetAndScale(histogram, lowSum, hiSum);
            }
            
            /// <summary>
            /// Determines the Offset and ScaleFactor values automatically
            /// based on the given histogram.
            /// </summary>
            /// <param name="histogram">The histogram used to determine the scaling values.</param>
            /// <param name="lowSum">The lower cutoff sum (histogram bin).</param>
            /// <param name="hiSum">The higher cutoff sum (histogram bin).</param>
            public void DetermineAutoOffsetAndScale(int[][] histogram, int lowSum, int hiSum)
            {
                // One offset and one scale are made per histogram channel.
                double[] offset = new double[histogram.GetLength(0)];
                double[] scaleFactor = new double[histogram.GetLength(0)];

                for (int i=0; i<offset.GetLength(0); i++)
                {
                    double low = InApplyUnits(Histogram.FindCumulativeSumIndex(histogram[i], lowSum), offset.Length);
                    double high = InApplyUnits(Histogram.FindCumulativeSumIndex(histogram[i], hiSum), offset.Length);
                    // The offset is minus the bin where the cumulative count reaches lowSum, since
                    // Apply adds it.
                    offset[i] = -low;
                    // The scale spreads the span from the lowSum bin to the hiSum bin over 0..1.
                    // Equal bins give infinity.
                    scaleFactor[i] = 1.0 / (high + offset[i]);

                }

                this.offset = offset;
                this.scaleFactor = scaleFactor;
            }

            /// <summary>
            /// A byte value in the units Apply scales in: linear light on the 24-bit gamma path,
            /// else the byte as a fraction of 255.
            /// </summary>
            private double InApplyUnits(double value, int channels)
            {
                if (gammaCorrection && channels == 3)
                {
                    return ColorUtil.InverseGammaCorrection(value / 255.0);
                }
                return value / 255.0;
            }


            /// <summary>
            /// Creates a new scaled bitmap based on <see cref="Offset"/> and <see cref="ScaleFactor"/>.
            /// 'New_Value = Scale_Factor * Old_Value + Offset'
            /// </summary>
            /// <param name="source">Source bitmap.</param>
            /// <returns>The destination bitmap.</returns>
            public Bitmap Apply(Bitmap source)
            {
                // The scaling is applied to a copy, so the source is left unchanged.
                Bitmap result = Image.Copy(source);
                ApplyInPlace(result);
                return result;
            }

            /// <summary>
            /// Applies the IUnaryOperation to the source <see cref="Bitmap"/> and places the result in the destination <see cref="Bitmap"/>.
            /// </summary>
            /// <param name="source">Source bitmap.</param>
            /// <param name="destination">Destination bitmap.</param>
            public void Apply(Bitmap source, Bitmap destination)
            {
                Image.CopyData(source, destination);
                ApplyInPlace(destination);
            }

            /// <summary>
            /// Performs in-place modification of the source image.
            /// </summary>
            /// <param name="source">Source image.</param>
            public void ApplyInPlace(Bitmap source)
            {
                // The whole image is locked, and the rectangle restriction is applied later in
                // ApplyInPlace(BitmapData).
                Rectangle bounds = new Rectangle(0, 0, source.Width, source.Height);
                BitmapData sourceData = source.LockBits(
                    bounds, ImageLockMode.ReadWrite, source.PixelFormat);

                ApplyInPlace(sourceData);

                source.UnlockBits(sourceData);
            }

            /// <summary>
            /// Performs in-place modification for Bitmap in BitmapData.
            /// </summary>
            /// <param name="sourceData">Source BitmapData.</param>
            public unsafe void ApplyInPlace(BitmapData sourceData)
            {
                byte* p = (byte*)sourceData.Scan0.ToPointer();
                int stride = sourceData.Stride;
                Rectangle actualRectangle = Util.LoopRectangle(rectangle, sourceData);

                switch (sourceData.PixelFormat)
                {
                    case PixelFormat.Format24bppRgb:
                        int[] pixel = new int[3];
                        double[] linear = new double[3];
                        // A single value is copied to all three channels. Per-channel arrays from
                        // the auto methods are used as they are.
                        double[] s = Util.ToTriplet(this.scaleFactor);
                        double[] o = Util.ToTriplet(this.offset);
                        double[] lut = null;

                        if (gammaCorrection)
						{
                            lut = ColorUtil.GetInverseGammaLUT();
                        }

                        for (int y=actualRectangle.Top; y<actualRectangle.Bottom; y++)
                        {
                            int offset = y*stride + actualRectangle.Left * 3;
                            byte *q = p + offset;

                            if (gammaCorrection)
                            {
                                for (int x=actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q, pixel);
                                    // The pixel is linearised so the scaling happens in linear
                                    // light, as the auto methods work out offset and scale here.
                                    ColorUtil.GammaRGBToRGB(pixel, linear, lut);

                                    linear[0] = s[0] * (linear[0] + o[0]);
                                    linear[1] = s[1] * (linear[1] + o[1]);
                                    linear[2] = s[2] * (linear[2] + o[2]);

                                    ColorUtil.RGBToGammaRGB(linear, pixel);

                                    Image24.SetPixel(q, pixel);
                                    q+=3;
                                }
							}
                            else
                            {
                                for (int x=actualRectangle.Left; x < actualRectangle.Right; x++)
                                {
                                    Image24.GetPixel(q, pixel);

                                    // Off the gamma path the offset is multiplied by 255 to put it
                                    // in byte units before scaling.
                                    pixel[0] = (int)Math.Round(s[0] * (pixel[0] + o[0] * 255.0));
                                    pixel[1] = (int)Math.Round(s[1] * (pixel[1] + o[1] * 255.0));
                                    pixel[2] = (int)Math.Round(s[2] * (pixel[2] + o[2] * 255.0));

                                    Image24.SetPixel(q, pixel);
                                    q+=3;
                                }
                            }
                        }
                        break;
                    case PixelFormat.Format8bppIndexed:
                        // The bytes are scaled as they are, with the offset multiplied by 255 as
                        // on the 24-bit path without gamma correction; only the first channel's
                        // values are used for 8-bit images.
                        double scaleFactor = this.scaleFactor[0];
                        for (int y = actualRectangle.Top; y < actualRectangle.Bottom; y++)
                        {
                            int offset = y * stride + actualRectangle.Left;
                            byte *q = p + offset;
                            for (int x = actualRectangle.Left; x < actualRectangle.Right; x++)
                            {
                                *q = Image.ToByte(Math.Round(scaleFactor * (*q + this.offset[0] * 255.0)));
                                q++;
                            }
                        }
                        break;
                    default:
                        throw new ArgumentException("This filter does not support " + sourceData.PixelFormat.ToString());
                }
            }
        }
    }
}
